' Plugs the people entity into a host through Common.IPeople: it supplies the entity's name,
' description and one menu node, opens its forms, and passes trash, restore and delete calls on to
' Rules.Entity and Rules.Trash. A license string is kept in a machine-wide registry key that
' GetRegKey opens for both license methods, and MenuItemClick opens its form only after
' LicenseCheck passes. AddressBookGetList turns a search filter into a WHERE clause, queries
' untrashed entities and copies their matching columns into an address-book table. Ids arrive as
' Long and are narrowed with CInt before reaching Rules.Entity.
Imports DataPLAN_SDK
Imports PeopleLibrary

Public Class LibraryManager
    Implements Common.IPeople

    ' Represent Autentication Service Client Code
    Private m_Code As String = "37421007"

    ''' <summary>
    ''' Opens the parent\entity key under LocalMachine with write access. If the key is missing, it
    ''' is created and given an empty License value, so a later GetValue("License") on it returns a
    ''' string rather than Nothing.
    ''' </summary>
    Private Function GetRegKey() As Microsoft.Win32.RegistryKey
        Dim RegKey As Microsoft.Win32.RegistryKey

        RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\x-PLAN\DataPLAN\Library\" & Rules.Setting.Common.EntityNameParent & "\" & Rules.Setting.Common.EntityName, True)
        If IsNothing(RegKey) Then
            RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\x-PLAN\DataPLAN\Library\" & Rules.Setting.Common.EntityNameParent & "\" & Rules.Setting.Common.EntityName)
            RegKey.SetValue("License", String.Empty)
        End If

        Return RegKey
    End Function

    Public Function GetEntityName() As String Implements Common.IPeople.GetEntityName
        Return Rules.Setting.Common.EntityName
    End Function

    Public Function GetEntityDescription() As String Implements Common.IPeople.GetEntityDescription
        Return Rules.Setting.Common.EntityDescription
    End Function

    Public Function GetMenuItemList() As System.Collections.Generic.List(Of Common.TreeNode) Implements Common.IPeople.GetMenuItemList
        Dim lst As New List(Of Common.TreeNode)
        
        Dim tnd As New Common.TreeNode
        tnd.Text = "- " & Rules.Setting.Common.EntityDescription
        ' The value is the "parent\name" path, which MenuItemClick compares against the same
        ' concatenation, so the two must be built the same way.
        tnd.Value = Rules.Setting.Common.EntityNameParent & "\" & Rules.Setting.Common.EntityName
        tnd.Image = My.Resources.users
        tnd.LibraryMng = Me
        tnd.IsLibrary = True
        lst.Add(tnd)

        Return lst
    End Function

    Public Sub MenuItemClick(ByVal value As String, ByVal MdiParent As System.Windows.Forms.Form) Implements Common.IPeople.MenuItemClick
        ' Passing True lets the license check show its form. When the check fails, no entity form
        ' opens.
        If LicenseCheck(True) Then
            Select Case value
                Case Rules.Setting.Common.EntityNameParent & "\" & Rules.Setting.Common.EntityName
                    Dim EditForm As New frmEntity
                    EditForm.MdiParent = MdiParent
                    EditForm.Show()
                    EditForm.WindowState = Windows.Forms.FormWindowState.Maximized
                    ' Clearing the local variable does not close the form; it stays open as an MDI
                    ' child.
                    EditForm = Nothing
            End Select
        End If
    End Sub

    Public Sub UpDateFeature() Implements Common.IPeople.UpDateFeature
        Rules.Feature.UpDateFeature(Nothing)
    End Sub

    ' Trash function
    Public Function TrashGetList() As DataPLAN_SDK.Data.Common.TrashDataTable Implements Common.IPeople.TrashGetList
        Dim dt As New DataPLAN_SDK.Data.Common.TrashDataTable
        ' If the query throws, the empty table created above is returned.
        Try
            dt = Rules.Trash.GetList(Nothing)
        Catch ex As Exception

        End Try
        Return dt
    End Function

    Public Sub TrashUndo(ByVal id As Long) Implements Common.IPeople.TrashUndo
        ' CInt narrows the id, so an id outside the Int32 range raises an OverflowException.
        Rules.Entity.UnTrash(CInt(id), Nothing)
    End Sub

    Public Sub TrashDelete(ByVal id As Long) Implements Common.IPeople.TrashDelete
        Rules.Entity.Delete(CInt(id), Nothing)
    End Sub
    ' Trash function

    ' License function
    Public Function LicenseGetNumber() As String Implements Common.IPeople.LicenseGetNumber
        ' Reads the stored value without validating it, so a freshly created key yields an empty
        ' string.
        Return CStr(GetRegKey.GetValue("License"))
    End Function

    Public Function LicenseCheck(ByVal ShowForm As Boolean) As Boolean Implements Common.IPeople.LicenseCheck
        Dim license As String
        Dim RegKey As Microsoft.Win32.RegistryKey

        RegKey = GetRegKey()
        license = CStr(RegKey.GetValue("License"))

        ' The stored value is written back only when License.Check accepts it; otherwise the
        ' registry is left unchanged.
        If (xPlanToolkit.Security.License.Check(license, m_Code, xPlanToolkit.Security.License.clientType.ClientServer, Rules.Setting.Common.EntityDescription, ShowForm)) Then
            RegKey.SetValue("License", license)
            Return True
        Else
            Return False
        End If
    End Function

    Public Function LicenseSetValue(ByVal license As String) As Boolean Implements Common.IPeople.LicenseSetValue
        Try
            Dim RegKey As Microsoft.Win32.RegistryKey

            RegKey = GetRegKey()

            ' Checks the supplied string without showing a form and stores it only if it passes.
            ' Any exception, including a registry failure, yields False.
            If (xPlanToolkit.Security.License.Check(license, m_Code, xPlanToolkit.Security.License.clientType.ClientServer, Rules.Setting.Common.EntityDescription, False)) Then
                RegKey.SetValue("License", license)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ' License function

    ' Address Book
    Public Function AddressBookGetList(ByVal filter As PeopleLibrary.Rules.Common.AddressBook.SearchFilter) As PeopleLibrary.Data.Common.AddressBook_CompleteDataTable Implements Common.IPeople.AddressBookGetList
        Dim dt As New PeopleLibrary.Data.Common.AddressBook_CompleteDataTable

        ' Without read permission, an empty address-book table is returned.
        If (DataPLAN_SDK.Rules.Security.Common.CheckPermission(Rules.Setting.Common.EntityName, DataPLAN_SDK.Rules.Security.Common.PermitionType.Read)) Then
            Dim objFilter As String
            Dim Row As PeopleLibrary.Data.Common.AddressBook_CompleteRow
            Dim objDataRow As ClientLibrary.Data.People.EntityRow
            Dim dtt As ClientLibrary.Data.People.EntityDataTable
            Dim Column As DataColumn

            objFilter = String.Empty
            ' Each non-empty filter field appends " AND " plus a condition that uses the column
            ' caption as the field name. Single quotes are doubled, and '%' & 'text' & '%' builds
            ' a contains match.
            If Not filter.Name = "" Then objFilter &= " AND " & dt.NameCompleteColumn.Caption & " Like '%' & '" & filter.Name.Replace("'", "''") & "' & '%'"
            If Not filter.Address = "" Then objFilter &= " AND " & dt.AddressCompleteColumn.Caption & " Like '%' & '" & filter.Address.Replace("'", "''") & "' & '%'"
            If Not filter.Letter = "" Then objFilter &= " AND UCASE(LEFT(" & dt.NameCompleteColumn.Caption & ",1)) = '" & filter.Letter.Replace("'", "''") & "'"

            dtt = New ClientLibrary.Data.People.EntityDataTable
            If Not filter.Email = "" Then objFilter &= " AND " & dt.EmailColumn.Caption & " Like '%' & '" & filter.Email.Replace("'", "''") & "' & '%'"
            If Not filter.Web = "" Then objFilter &= " AND " & dt.WebColumn.Caption & " Like '%' & '" & filter.Web.Replace("'", "''") & "' & '%'"
            ' A phone filter matches when any of the four phone columns contains the text.
            If Not filter.Phone = "" Then objFilter &= " AND (" & dt.PhoneHomeColumn.Caption & " Like '%' & '" & filter.Phone.Replace("'", "''") & "' & '%' OR " & _
                                                       dt.PhoneOfficeColumn.Caption & " Like '%' & '" & filter.Phone.Replace("'", "''") & "' & '%' OR " & _
                                                       dt.PhoneMobileColumn.Caption & " Like '%' & '" & filter.Phone.Replace("'", "''") & "' & '%' OR " & _
                                                       dt.PhoneFaxColumn.Caption & " Like '%' & '" & filter.Phone.Replace("'", "''") & "' & '%')"

            ' This clause is always appended, so objFilter is never empty when it is checked
            ' below.
            objFilter &= " AND " & dtt.IsTrashedColumn.Caption & "=FALSE"

            ' Mid starting at position 6 drops the leading five-character " AND ". For example, "
            ' AND A AND B" becomes " WHERE A AND B".
            If objFilter.Length > 0 Then objFilter = " WHERE " & Mid(objFilter, 6, objFilter.Length)
            ' Replaces the empty table created earlier, which served only to supply the
            ' IsTrashedColumn caption.
            dtt = Rules.Entity.GetList(objFilter, Nothing)

            For Each objDataRow In dtt.Rows
                Row = DirectCast(dt.NewRow, PeopleLibrary.Data.Common.AddressBook_CompleteRow)

                Row.EntityName = Rules.Setting.Common.EntityName
                Row.EntityDescription = Rules.Setting.Common.EntityDescription

                ' Copies every column by caption except the two set above, so the entity row must
                ' have a column for each remaining caption.
                For Each Column In dt.Columns
                    If Not Column.Caption = dt.EntityNameColumn.Caption And Not Column.Caption = dt.EntityDescriptionColumn.Caption Then
                        Row(Column.Caption) = objDataRow(Column.Caption)
                    End If
                Next

                dt.Rows.Add(Row)
            Next
        End If

        Return dt
    End Function

    Public Sub AddressBookModify(ByVal id As Long, ByVal MdiParent As System.Windows.Forms.Form) Implements Common.IPeople.AddressBookModify
        Dim frmObj As New frmEntity_Single(id)
        frmObj.MdiParent = MdiParent
        frmObj.Show()
        frmObj = Nothing
    End Sub

    Public Sub AddressBookDelete(ByVal id As Long) Implements Common.IPeople.AddressBookDelete
        ' Moves the entity to the trash rather than removing it; TrashUndo restores it and
        ' TrashDelete removes it.
        Rules.Entity.Trash(CInt(id), Nothing)
    End Sub
    ' Address Book
End Class
