Namespace Data
''' <summary>
''' The nested table and row classes define the layouts that the rules code fills and sends to the
''' archive; nothing here adds them to a People instance.
''' </summary>
Public Class People
    Inherits DataSet

    ''' <summary>
    ''' The property initializers add the columns in declaration order (Id first, IsTrashed last)
    ''' before the constructor body runs, so the loop below sees all fifteen columns.
    ''' </summary>
    Public Class EntityDataTable
        Inherits DataTable
        ''' <summary>
        ''' Every Columns.Add call without a type makes a String column, so the String defaults set
        ''' in the constructor apply to all of those.
        ''' </summary>
        Public ReadOnly Property IdColumn As DataColumn = Columns.Add("Id", GetType(Long))
        Public ReadOnly Property NameColumn As DataColumn = Columns.Add("Name")
        Public ReadOnly Property NameCompleteColumn As DataColumn = Columns.Add("NameComplete")
        Public ReadOnly Property AddressCompleteColumn As DataColumn = Columns.Add("AddressComplete")
        Public ReadOnly Property DateBirthColumn As DataColumn = Columns.Add("DateBirth", GetType(Date))
        Public ReadOnly Property FiscalCodeColumn As DataColumn = Columns.Add("FiscalCode")
        Public ReadOnly Property PIVAColumn As DataColumn = Columns.Add("PIVA")
        Public ReadOnly Property PhoneHomeColumn As DataColumn = Columns.Add("PhoneHome")
        Public ReadOnly Property PhoneOfficeColumn As DataColumn = Columns.Add("PhoneOffice")
        Public ReadOnly Property PhoneMobileColumn As DataColumn = Columns.Add("PhoneMobile")
        Public ReadOnly Property PhoneFaxColumn As DataColumn = Columns.Add("PhoneFax")
        Public ReadOnly Property EmailColumn As DataColumn = Columns.Add("Email")
        Public ReadOnly Property WebColumn As DataColumn = Columns.Add("Web")
        Public ReadOnly Property IdBankColumn As DataColumn = Columns.Add("IdBank", GetType(Long))
        Public ReadOnly Property IsTrashedColumn As DataColumn = Columns.Add("IsTrashed", GetType(Boolean))

        Public Sub New()
            TableName = "Entity"
            ' Text columns start empty rather than DBNull, since Validated compares them with "".
            For Each C As DataColumn In Columns
                If C.DataType Is GetType(String) Then C.DefaultValue = String.Empty
            Next
            ' A new row gets IdBank 0, the Id of the empty choice that frmEntity.BankList puts
            ' first, so an unsaved client shows no bank; DateBirth gets no default and stays
            ' DBNull, which frmEntity_Single reads as an unchecked date.
            IdBankColumn.DefaultValue = 0
            ' With this default, a row is trashed only when IsTrashed is set explicitly;
            ' Rules.Trash.GetList reads rows where it is TRUE.
            IsTrashedColumn.DefaultValue = False
        End Sub

        ''' <summary>
        ''' Because of this override, the table's NewRow builds EntityRow objects, so callers can
        ''' cast rows, as Feature.UpDateFeature does, and read Id and IdBank.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New EntityRow(builder)
        End Function
    End Class

    Public Class EntityRow
        Inherits DataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property Id As Long
            Get
                ' The Object value is narrowed to Long at run time, so a DBNull Id throws
                ' InvalidCastException.
                Return Me("Id")
            End Get
        End Property

        Public ReadOnly Property IdBank As Long
            Get
                ' New rows hold the default 0, so this reads 0 for them rather than failing on
                ' DBNull.
                Return Me("IdBank")
            End Get
        End Property
    End Class

    ' A snapshot of the entity row for each action, with the display columns HistoryAction and Bank.
    Public Class Entity_HistoryDataTable
        Inherits EntityDataTable
        ''' <summary>
        ''' These initializers run after the whole base constructor, so the columns come after
        ''' IsTrashed and miss the String.Empty defaults that the base loop set.
        ''' </summary>
        Public ReadOnly Property HistoryIdActionColumn As DataColumn = Columns.Add("HistoryIdAction", GetType(Integer))
        Public ReadOnly Property HistoryDateColumn As DataColumn = Columns.Add("HistoryDate", GetType(Date))

        Public Sub New()
            ' This replaces the "Entity" name that the base constructor set first; cmdInsert uses
            ' the table name to pick the archive table.
            TableName = "Entity_History"
            ' These text columns have no default and stay DBNull until set; the HistoryAction and
            ' Bank getters then fail, because DBNull does not convert to String.
            Columns.Add("HistoryAction")
            Columns.Add("Bank")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New Entity_HistoryRow(builder)
        End Function
    End Class

    Public Class Entity_HistoryRow
        Inherits EntityRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property HistoryIdAction As Integer
            Get
                Return Me("HistoryIdAction")
            End Get
        End Property

        Public Property HistoryAction As String
            Get
                Return Me("HistoryAction")
            End Get
            Set(ByVal value As String)
                Me("HistoryAction") = value
            End Set
        End Property

        Public Property Bank As String
            Get
                Return Me("Bank")
            End Get
            Set(ByVal value As String)
                Me("Bank") = value
            End Set
        End Property
    End Class

    ' The features stored for each entity: Id is the entity's.
    Public Class Feature_EntityDataTable
        Inherits DataTable
        ''' <summary>
        ''' One row exists per entity and feature, so the pair Id and IdFeature identifies a row;
        ''' Feature.Delete and UpDateFeature match on these columns.
        ''' </summary>
        Public ReadOnly Property IdColumn As DataColumn = Columns.Add("Id", GetType(Long))
        Public ReadOnly Property IdFeatureColumn As DataColumn = Columns.Add("IdFeature", GetType(Long))
        ''' <summary>
        ''' The column order Id, IdFeature, FeatureValue is what the positional Rows.Add in
        ''' Feature.AddNew relies on.
        ''' </summary>
        Public ReadOnly Property FeatureValueColumn As DataColumn = Columns.Add("FeatureValue")

        Public Sub New()
            TableName = "Feature_Entity"
        End Sub
    End Class
End Class
End Namespace
