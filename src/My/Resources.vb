Namespace My.Resources
Friend Module Resources

    ' The library's menu icon: a blank placeholder.
    Friend ReadOnly Property users As Bitmap
        Get
            Return New Bitmap(16, 16)
        End Get
    End Property

End Module
End Namespace
