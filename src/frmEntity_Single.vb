' One client (Id 0 = a new one): its fields, its features and its history.
Public Class frmEntity_Single
    Inherits Form

    ''' <summary>
    ''' Each name is both a TextBox name and an EntityDataTable column name; ShowClient and Save
    ''' copy values by name in both directions.
    ''' </summary>
    Private Shared ReadOnly Names() As String = {"Name", "NameComplete", "AddressComplete", "FiscalCode", "PIVA", "PhoneHome", "PhoneOffice", "PhoneMobile", "PhoneFax", "Email", "Web"}
    ''' <summary>
    ''' A value of 0 means not yet stored; Save replaces it with the Id that Rules.Entity.AddNew
    ''' returns.
    ''' </summary>
    Private Id As Long
    ''' <summary>
    ''' This holds the single row shown; Save writes the inputs back into it before storing.
    ''' </summary>
    Private DT As EntityDataTable
    ''' <summary>
    ''' The definitions are loaded once; their FeatureValue column is what the feature grid edits
    ''' and Save passes on.
    ''' </summary>
    Private ReadOnly Feature As DataPLAN_SDK.Data.Common.Feature_Entity_DefaultDataTable = DataPLAN_SDK.Rules.Common.Feature_Entity_Default.GetList(Rules.Setting.Common.EntityName)
    Private ReadOnly Fields As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
    Private ReadOnly History As New DataGridView With {.Name = "History", .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False}

    Public Sub New(ByVal Id As Long)
        Me.Id = Id
        Text = Rules.Setting.Common.EntityDescription
        Size = New Size(900, 600)
        Dim Captions() As String = {"Nome", "Nome completo", "Indirizzo", "Codice fiscale", "Partita IVA", "Telefono casa", "Telefono ufficio", "Cellulare", "Fax", "Email", "Web"}
        For i As Integer = 0 To Names.Length - 1
            frmEntity.AddInput(Fields, Captions(i), New TextBox With {.Name = Names(i)})
        Next
        frmEntity.AddInput(Fields, "Data di nascita", New DateTimePicker With {.Name = "DateBirth", .Format = DateTimePickerFormat.Short, .ShowCheckBox = True})
        frmEntity.AddInput(Fields, "Banca", frmEntity.BankList())
        Fields.Controls.Add(frmEntity.Command("Salva", AddressOf Save))
        Controls.AddRange({History, frmEntity.FeatureGrid(Feature), Fields})
        ShowClient()
    End Sub

    Private Sub ShowClient()
        DT = Rules.Entity.GetSingle(Id)
        ' A new row takes the table defaults: empty text, IdBank 0 and DateBirth DBNull.
        If Id = 0 Then DT.Rows.Add(DT.NewRow)
        Dim R As DataRow = DT.Rows(0)
        For Each Name As String In Names
            Fields.Controls(Name).Text = R(Name)
        Next
        Dim DateBirth As DateTimePicker = Fields.Controls("DateBirth")
        ' A DBNull date unchecks the picker; otherwise it shows the stored date.
        DateBirth.Checked = Not IsDBNull(R("DateBirth"))
        If DateBirth.Checked Then DateBirth.Value = R("DateBirth")
        ' 0 selects the empty bank choice.
        CType(Fields.Controls("IdBank"), ComboBox).SelectedValue = R("IdBank")
        Dim Stored As Feature_EntityDataTable = Rules.Feature.GetList(Id)
        For Each F As DataRow In Feature.Rows
            Dim S() As DataRow = Stored.Select(Stored.IdFeatureColumn.Caption & " = " & F("IdFeature"))
            ' A stored value takes precedence over the definition's default; for example, feature
            ' 4 shows its stored value if one exists, or else DefaultValue.
            F("FeatureValue") = If(S.Length > 0, S(0)("FeatureValue"), F("DefaultValue"))
        Next
        History.DataSource = Rules.Entity.GetHistoryList(Id)
    End Sub

    Private Sub Save()
        Dim R As DataRow = DT.Rows(0)
        For Each Name As String In Names
            R(Name) = Fields.Controls(Name).Text
        Next
        Dim DateBirth As DateTimePicker = Fields.Controls("DateBirth")
        ' .Date drops any time part, and an unchecked picker stores DBNull.
        R("DateBirth") = If(DateBirth.Checked, DateBirth.Value.Date, DBNull.Value)
        R("IdBank") = CType(Fields.Controls("IdBank"), ComboBox).SelectedValue
        ' This commits a feature value still being edited before the table is passed on.
        BindingContext(Feature).EndCurrentEdit()
        If Id = 0 Then Id = Rules.Entity.AddNew(DT, Feature) Else Rules.Entity.Modify(DT, Feature)
        ' Reloading reads the client, its features and its history back from the archive,
        ' including the Id just assigned.
        ShowClient()
    End Sub
End Class
