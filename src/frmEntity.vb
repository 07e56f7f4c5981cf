' The client list: a search on every field of Rules.Entity.SearchFilter, its results and their commands.
Public Class frmEntity
    Inherits Form

    ''' <summary>
    ''' Each name is both a TextBox name and a SearchFilter field name; Search sets the fields by
    ''' reflection, so both sides must change together, and Captions must stay in the same order and
    ''' length.
    ''' </summary>
    Private Shared ReadOnly Names() As String = {"Name", "Address", "FiscalCode", "PIVA", "Phone", "Email", "Web"}
    ''' <summary>
    ''' Filter lasts as long as the form; its Feature table is bound to the feature grid, so values
    ''' typed there go into the search.
    ''' </summary>
    Private ReadOnly Filter As New Rules.Entity.SearchFilter
    ''' <summary>
    ''' Search finds each input by its Name through Fields.Controls.
    ''' </summary>
    Private ReadOnly Fields As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
    Private ReadOnly Result As New DataGridView With {.Name = "Result", .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}

    Public Sub New()
        Text = Rules.Setting.Common.EntityDescription
        Dim Captions() As String = {"Nome", "Indirizzo", "Codice fiscale", "Partita IVA", "Telefono", "Email", "Web"}
        For i As Integer = 0 To Names.Length - 1
            AddInput(Fields, Captions(i), New TextBox With {.Name = Names(i)})
        Next
        AddInput(Fields, "Data di nascita", New DateTimePicker With {.Name = "DateBirth", .Format = DateTimePickerFormat.Short, .ShowCheckBox = True, .Checked = False})
        AddInput(Fields, "Banca", BankList())
        ' With no result rows, CurrentRow is Nothing; the resulting error reaches the message box
        ' in Command.
        Dim Edit As Button = Command("Modifica", Sub() Open(Result.CurrentRow.Cells("Id").Value))
        Dim Buttons As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        ' Id 0 opens frmEntity_Single on a new client.
        Buttons.Controls.AddRange({Command("Cerca", AddressOf Search), Command("Nuovo", Sub() Open(0)), Edit,
                                  Command("Elimina", Sub()
                                                         Rules.Entity.Trash(Result.CurrentRow.Cells("Id").Value)
                                                         ' Searching again refreshes the grid so the trashed
                                                         ' row drops out when the filter excludes it.
                                                         Search()
                                                     End Sub),
                                  Command("Stampa", Sub() Rules.Entity.Print(Result.DataSource, MdiParent))})
        ' A double-click goes through the Edit button, so it gets the same error handling.
        AddHandler Result.CellDoubleClick, Sub() Edit.PerformClick()
        ' The last control added docks first, so Fields is at the top, then the feature grid, then
        ' the buttons, and Result fills what is left.
        Controls.AddRange({Result, Buttons, FeatureGrid(Filter.Feature), Fields})
    End Sub

    Private Sub Search()
        For Each Name As String In Names
            ' GetField returns Nothing for a name SearchFilter lacks, and SetValue then fails.
            GetType(Rules.Entity.SearchFilter).GetField(Name).SetValue(Filter, Fields.Controls(Name).Text)
        Next
        Dim DateBirth As DateTimePicker = Fields.Controls("DateBirth")
        ' The date is sent as yyyy-MM-dd text, or as an empty string when the box is unchecked.
        Filter.DateBirth = If(DateBirth.Checked, DateBirth.Value.ToString("yyyy-MM-dd"), String.Empty)
        Dim Bank As ComboBox = Fields.Controls("IdBank")
        ' Index 0 is the empty choice from BankList, so only a real bank sets IdBank; the third
        ' entry, for example, gives that bank's Id as text.
        Filter.IdBank = If(Bank.SelectedIndex > 0, CStr(Bank.SelectedValue), String.Empty)
        ' Ending the pending edit of the current feature row puts the value just typed into
        ' Filter.Feature before the query runs.
        BindingContext(Filter.Feature).EndCurrentEdit()
        Result.DataSource = Rules.Entity.GetList(Filter)
    End Sub

    Private Sub Open(ByVal Id As Long)
        Dim frmObj As New frmEntity_Single(Id)
        ' The child form opens inside the same host MDI window as this list.
        frmObj.MdiParent = MdiParent
        frmObj.Show()
    End Sub

    ' A button whose errors, the rules' messages among them, are shown in a message box.
    Friend Shared Function Command(ByVal Caption As String, ByVal Action As Action) As Button
        Dim B As New Button With {.Name = Caption, .Text = Caption, .AutoSize = True}
        AddHandler B.Click, Sub()
                                Try
                                    Action()
                                Catch ex As Exception
                                    ' Any exception from the action is caught here and shown as
                                    ' its message, so none escapes the Click handler.
                                    MessageBox.Show(ex.Message, Rules.Setting.Common.EntityDescription, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End Sub
        Return B
    End Function

    Friend Shared Sub AddInput(ByVal Panel As FlowLayoutPanel, ByVal Caption As String, ByVal Input As Control)
        Panel.Controls.Add(New Label With {.Text = Caption, .AutoSize = True, .Anchor = AnchorStyles.Left})
        Panel.Controls.Add(Input)
    End Sub

    ' The host's banks, with an empty choice (Id 0) first.
    Friend Shared Function BankList() As ComboBox
        Dim DT As DataTable = DataPLAN_SDK.Rules.Common.Common_DataPLAN_Bank.GetList()
        Dim R As DataRow = DT.NewRow
        ' This row has Id 0 and no NameComplete, so the first item shows blank; it lives only in
        ' this table and is never written back.
        R("Id") = 0
        DT.Rows.InsertAt(R, 0)
        ' The BindingContext is set before DataSource, so the list binds while the combo still has
        ' no parent form and SelectedValue works at once.
        Return New ComboBox With {.Name = "IdBank", .DropDownStyle = ComboBoxStyle.DropDownList, .BindingContext = New BindingContext, .DisplayMember = "NameComplete", .ValueMember = "Id", .DataSource = DT}
    End Function

    ' The features' descriptions and their values, which the user fills in.
    Friend Shared Function FeatureGrid(ByVal DT As DataTable) As DataGridView
        ' The user can only edit values, not add or remove feature rows.
        Dim Grid As New DataGridView With {.Name = "Feature", .Dock = DockStyle.Top, .Height = 120, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .DataSource = DT}
        ' This runs after the columns are generated on each binding: it hides all but Description
        ' and FeatureValue and leaves only FeatureValue editable.
        AddHandler Grid.DataBindingComplete, Sub()
                                                 For Each C As DataGridViewColumn In Grid.Columns
                                                     C.Visible = C.Name = "Description" Or C.Name = "FeatureValue"
                                                     C.ReadOnly = C.Name <> "FeatureValue"
                                                 Next
                                             End Sub
        Return Grid
    End Function
End Class
