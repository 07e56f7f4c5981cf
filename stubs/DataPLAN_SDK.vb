' Stand-in for the host maker's DataPLAN_SDK assembly, with only the members ClientLibrary calls.
' The archive is one DataSet kept as an XML file with its schema; the Access-style SQL that the
' library writes is turned into DataTable.Select filters.
Namespace DataPLAN_SDK.Rules
Public Module DataAccess

    ' The archive's location: a file beside the program unless set otherwise.
    Public Property StringConnection As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Archive.xml")

    Public Class CommandConnection
        Friend ReadOnly Data As New DataSet("Archive")
        Private ReadOnly FileName As String

        Public Sub New(ByVal StringConnection As String)
            FileName = StringConnection
            If IO.File.Exists(FileName) Then Data.ReadXml(FileName, XmlReadMode.ReadSchema)
        End Sub

        Public ReadOnly Property Connection As CommandConnection = Me
        Public ReadOnly Property Transaction As CommandConnection = Me

        Public Sub Commit()
            Data.AcceptChanges()
            Data.WriteXml(FileName, XmlWriteMode.WriteSchema)
        End Sub

        Public Sub Rollback()
            Data.RejectChanges()
        End Sub

        Public Sub Close()
            Data.Clear()
        End Sub
    End Class

    ' Fills DT from "SELECT * FROM table [WHERE condition]"; each ? in the condition takes the next value.
    Public Function cmdSelect(Of T As DataTable)(ByVal DT As T, ByVal SQL As String, ByVal CommandConnection As CommandConnection, ByVal ParamArray Values() As Object) As T
        Dim M As Match = Regex.Match(SQL, "^\s*SELECT \* FROM (\w+)(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not CommandConnection.Data.Tables.Contains(M.Groups(1).Value) Then Return DT
        For Each R As DataRow In CommandConnection.Data.Tables(M.Groups(1).Value).Select(Filter(M.Groups(1).Value, M.Groups(2).Value, Values))
            Dim N As DataRow = DT.NewRow
            For Each C As DataColumn In DT.Columns
                If R.Table.Columns.Contains(C.ColumnName) Then N(C) = R(C.ColumnName)
            Next
            DT.Rows.Add(N)
        Next
        DT.AcceptChanges()
        Return DT
    End Function

    ' Adds the rows of DT; with NewId each row gets the next Id, and the last one is returned.
    Public Function cmdInsert(ByVal DT As DataTable, ByVal CommandConnection As CommandConnection, Optional ByVal NewId As Boolean = False) As Long
        If Not CommandConnection.Data.Tables.Contains(DT.TableName) Then
            Dim Table As DataTable = CommandConnection.Data.Tables.Add(DT.TableName)
            For Each C As DataColumn In DT.Columns
                Table.Columns.Add(C.ColumnName, C.DataType)
            Next
        End If
        Dim Archive As DataTable = CommandConnection.Data.Tables(DT.TableName)
        Dim Id As Long = 0
        For Each R As DataRow In DT.Rows
            Dim N As DataRow = Archive.NewRow
            For Each C As DataColumn In DT.Columns
                N(C.ColumnName) = R(C)
            Next
            If NewId Then
                Dim Max As Object = Archive.Compute("MAX(Id)", String.Empty)
                Id = If(IsDBNull(Max), 0, Max) + 1
                N("Id") = Id
            End If
            Archive.Rows.Add(N)
        Next
        Return Id
    End Function

    ' Writes each row of DT over the stored row with the same Id.
    Public Sub cmdModify(ByVal DT As DataTable, ByVal CommandConnection As CommandConnection)
        Dim Archive As DataTable = CommandConnection.Data.Tables(DT.TableName)
        For Each R As DataRow In DT.Rows
            Dim Stored As DataRow = Archive.Select("Id = " & R("Id"))(0)
            For Each C As DataColumn In DT.Columns
                Stored(C.ColumnName) = R(C)
            Next
        Next
    End Sub

    Public Sub cmdDelete(ByVal TableName As String, ByVal Condition As String, ByVal CommandConnection As CommandConnection, ByVal ParamArray Values() As Object)
        If Not CommandConnection.Data.Tables.Contains(TableName) Then Return
        For Each R As DataRow In CommandConnection.Data.Tables(TableName).Select(Filter(TableName, Condition, Values))
            R.Delete()
        Next
    End Sub

    ' Turns an Access-style WHERE clause into a DataTable.Select filter.
    Private Function Filter(ByVal TableName As String, ByVal Condition As String, ByVal Values() As Object) As String
        Dim i As Integer = 0
        Condition = Regex.Replace(Condition, "^\s*WHERE\b", String.Empty, RegexOptions.IgnoreCase)
        Condition = Regex.Replace(Condition, "UCASE\(LEFT\(([^,]+),\s*(\d+)\)\)", "SUBSTRING($1,1,$2)", RegexOptions.IgnoreCase)
        Condition = Regex.Replace(Condition, "\b" & TableName & "\.", String.Empty)
        ' String literals are kept as they are; outside them & joins text and ? takes a value.
        Return Regex.Replace(Condition, "'(?:[^']|'')*'|&|\?",
            Function(M As Match)
                If M.Value = "&" Then Return "+"
                If M.Value <> "?" Then Return M.Value
                i += 1
                If TypeOf Values(i - 1) Is String Then Return "'" & Values(i - 1).Replace("'", "''") & "'"
                Return Convert.ToString(Values(i - 1), Globalization.CultureInfo.InvariantCulture)
            End Function)
    End Function

End Module
End Namespace

Namespace DataPLAN_SDK.Rules.Security
Public Module Rights

    ' The rights taken away, as "EntityName.PermitionType"; every other right is granted.
    Public ReadOnly Denied As New List(Of String)

    Public Enum PermitionType
        Read
        Update
    End Enum

    Public Sub HavePermission(ByVal EntityName As String, ByVal Type As PermitionType)
        If Denied.Contains(EntityName & "." & Type.ToString) Then Throw New UnauthorizedAccessException("Permesso negato: " & EntityName & " (" & Type.ToString & ").")
    End Sub

End Module
End Namespace

Namespace DataPLAN_SDK.Rules.Security.Common
Public Module CommonRights

    Public Enum PermitionType
        Read
        Update
    End Enum

    Public Function CheckPermission(ByVal EntityName As String, ByVal Type As PermitionType) As Boolean
        Return Not Rights.Denied.Contains(EntityName & "." & Type.ToString)
    End Function

End Module
End Namespace

Namespace DataPLAN_SDK.Rules.Common
Public Module Trash

    Public Enum ActionType
        Insert = 1
        Modify
        Trash
        UnTrash
    End Enum

    Public Function GetActionTypeString(ByVal Action As ActionType) As String
        Return {String.Empty, "Inserimento", "Modifica", "Cestinato", "Ripristinato"}(Action)
    End Function

End Module

Public Module Feature_Entity_Default
    ' The host's feature definitions for one entity; FeatureValue starts empty.
    Public Function GetList(ByVal EntityName As String, Optional ByVal CommandConnection As DataAccess.CommandConnection = Nothing) As Data.Common.Feature_Entity_DefaultDataTable
        Return DataAccess.cmdSelect(New Data.Common.Feature_Entity_DefaultDataTable, "SELECT * FROM Feature_Entity_Default WHERE EntityName = ?", If(CommandConnection, New DataAccess.CommandConnection(DataAccess.StringConnection)), EntityName)
    End Function
End Module

Public Module Common_DataPLAN_Bank
    Public Function GetList(Optional ByVal CommandConnection As DataAccess.CommandConnection = Nothing) As Data.Common.Common_DataPLAN_BankDataTable
        Return DataAccess.cmdSelect(New Data.Common.Common_DataPLAN_BankDataTable, "SELECT * FROM Common_DataPLAN_Bank", If(CommandConnection, New DataAccess.CommandConnection(DataAccess.StringConnection)))
    End Function
End Module
End Namespace

Namespace DataPLAN_SDK.Data
Public Class Common
    Inherits DataSet

    Public Class TrashDataTable
        Inherits DataTable
        Public Sub New()
            TableName = "Trash"
            Columns.Add("Id", GetType(Long))
            Columns.Add("EntityName")
            Columns.Add("Description")
        End Sub
    End Class

    Public Class Feature_Entity_Default
        Public Enum TypeFeature
            _TEXT
            _YESNO
        End Enum
    End Class

    ' The host's feature definitions: each entity's features, their type and default value.
    Public Class Feature_Entity_DefaultDataTable
        Inherits DataTable
        Public ReadOnly Property IdFeatureColumn As DataColumn = Columns.Add("IdFeature", GetType(Long))
        Public ReadOnly Property FeatureValueColumn As DataColumn = Columns.Add("FeatureValue")

        Public Sub New()
            TableName = "Feature_Entity_Default"
            FeatureValueColumn.DefaultValue = String.Empty
            Columns.Add("EntityName")
            Columns.Add("Description")
            Columns.Add("IdType", GetType(Integer))
            Columns.Add("DefaultValue")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New Feature_Entity_DefaultRow(builder)
        End Function
    End Class

    Public Class Feature_Entity_DefaultRow
        Inherits DataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property IdFeature As Long
            Get
                Return Me("IdFeature")
            End Get
        End Property

        Public ReadOnly Property IdType As Integer
            Get
                Return Me("IdType")
            End Get
        End Property

        Public ReadOnly Property FeatureValue As String
            Get
                Return Me("FeatureValue")
            End Get
        End Property
    End Class

    Public Class Common_DataPLAN_BankDataTable
        Inherits DataTable
        Public ReadOnly Property IdColumn As DataColumn = Columns.Add("Id", GetType(Long))
        Public ReadOnly Property NameCompleteColumn As DataColumn = Columns.Add("NameComplete")

        Public Sub New()
            TableName = "Common_DataPLAN_Bank"
        End Sub
    End Class
End Class
End Namespace
