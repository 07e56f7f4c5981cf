' Stand-in for the host maker's PeopleLibrary assembly: the interface through which the host
' loads a people library, and the address book types it hands over.
Namespace PeopleLibrary.Common
Public Interface IPeople
    Function GetEntityName() As String
    Function GetEntityDescription() As String
    Function GetMenuItemList() As List(Of TreeNode)
    Sub MenuItemClick(ByVal value As String, ByVal MdiParent As Form)
    Sub UpDateFeature()
    Function TrashGetList() As DataPLAN_SDK.Data.Common.TrashDataTable
    Sub TrashUndo(ByVal id As Long)
    Sub TrashDelete(ByVal id As Long)
    Function LicenseGetNumber() As String
    Function LicenseCheck(ByVal ShowForm As Boolean) As Boolean
    Function LicenseSetValue(ByVal license As String) As Boolean
    Function AddressBookGetList(ByVal filter As Rules.Common.AddressBook.SearchFilter) As Data.Common.AddressBook_CompleteDataTable
    Sub AddressBookModify(ByVal id As Long, ByVal MdiParent As Form)
    Sub AddressBookDelete(ByVal id As Long)
End Interface

Public Class TreeNode
    Public Text As String
    Public Value As String
    Public Image As Image
    Public LibraryMng As IPeople
    Public IsLibrary As Boolean
End Class
End Namespace

Namespace PeopleLibrary.Rules.Common
Public Class AddressBook
    Public Class SearchFilter
        Public Name As String = String.Empty
        Public Address As String = String.Empty
        Public Letter As String = String.Empty
        Public Email As String = String.Empty
        Public Web As String = String.Empty
        Public Phone As String = String.Empty
    End Class
End Class
End Namespace

Namespace PeopleLibrary.Data
Public Class Common
    Inherits DataSet

    Public Class AddressBook_CompleteDataTable
        Inherits DataTable
        Public ReadOnly Property EntityNameColumn As DataColumn = Columns.Add("EntityName")
        Public ReadOnly Property EntityDescriptionColumn As DataColumn = Columns.Add("EntityDescription")
        Public ReadOnly Property NameCompleteColumn As DataColumn = Columns.Add("NameComplete")
        Public ReadOnly Property AddressCompleteColumn As DataColumn = Columns.Add("AddressComplete")
        Public ReadOnly Property EmailColumn As DataColumn = Columns.Add("Email")
        Public ReadOnly Property WebColumn As DataColumn = Columns.Add("Web")
        Public ReadOnly Property PhoneHomeColumn As DataColumn = Columns.Add("PhoneHome")
        Public ReadOnly Property PhoneOfficeColumn As DataColumn = Columns.Add("PhoneOffice")
        Public ReadOnly Property PhoneMobileColumn As DataColumn = Columns.Add("PhoneMobile")
        Public ReadOnly Property PhoneFaxColumn As DataColumn = Columns.Add("PhoneFax")

        Public Sub New()
            TableName = "AddressBook_Complete"
            Columns.Add("Id", GetType(Long))
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New AddressBook_CompleteRow(builder)
        End Function
    End Class

    Public Class AddressBook_CompleteRow
        Inherits DataRow
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public WriteOnly Property EntityName As String
            Set(ByVal value As String)
                Me("EntityName") = value
            End Set
        End Property

        Public WriteOnly Property EntityDescription As String
            Set(ByVal value As String)
                Me("EntityDescription") = value
            End Set
        End Property
    End Class
End Class
End Namespace
