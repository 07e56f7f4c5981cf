' Stand-in for the host maker's xPlanToolkit assembly, with only the members ClientLibrary calls.
' License stands in for a licence server and always refuses; Report stands in for the report renderer.
Namespace xPlanToolkit.Security
Public Class License

    Public Enum clientType
        ClientServer
    End Enum

    ' No licence server can be reached from here: every key is refused and nothing is shown.
    Public Shared Function Check(ByVal license As String, ByVal code As String, ByVal type As clientType, ByVal description As String, ByVal ShowForm As Boolean) As Boolean
        Return False
    End Function

End Class
End Namespace

Namespace xPlanToolkit.Windows.Forms.ReportNet
Public Class DataSourceObject
    Public Name As String
    Public Value As Object
End Class
End Namespace

Namespace xPlanToolkit.Windows.Forms.Report
Public Class Report

    ' Reads the report definition beside the program and shows, for each of its data sets, the
    ' fields it names from the data source of that name.
    Public Shared Sub Preview(ByVal EntityNameParent As String, ByVal EntityName As String, ByVal FileName As String, ByVal DataSources As List(Of ReportNet.DataSourceObject), ByVal Description As String, ByVal MdiParent As Form)
        Dim Definition As XDocument = XDocument.Load(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, FileName))
        Dim Preview As New Form With {.Text = Description, .MdiParent = MdiParent}
        For Each DataSet As XElement In Definition.Descendants().Where(Function(E) E.Name.LocalName = "DataSet")
            Dim Source As ReportNet.DataSourceObject = DataSources.Find(Function(S) S.Name = DataSet.@Name)
            If Source Is Nothing Then Throw New ArgumentException("Il report " & FileName & " richiede la sorgente dati " & DataSet.@Name & ", che non è stata fornita.")
            Dim Grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False}
            Dim Fields As List(Of String) = DataSet.Descendants().Where(Function(E) E.Name.LocalName = "DataField").Select(Function(E) E.Value).ToList()
            Fields.ForEach(Sub(F) Grid.Columns.Add(F, F))
            For Each R As DataRow In CType(Source.Value, DataTable).Rows
                Grid.Rows.Add(Fields.Select(Function(F) R(F)).ToArray())
            Next
            Preview.Controls.Add(Grid)
        Next
        Preview.Show()
    End Sub

End Class
End Namespace
