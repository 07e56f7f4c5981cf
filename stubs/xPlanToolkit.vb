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

    Public Shared Sub Preview(ByVal EntityNameParent As String, ByVal EntityName As String, ByVal FileName As String, ByVal DataSources As List(Of ReportNet.DataSourceObject), ByVal Description As String, ByVal MdiParent As Form)
    End Sub

End Class
End Namespace
