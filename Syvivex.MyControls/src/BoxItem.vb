Namespace BoxItem

    ''' <summary>
    ''' Item with an integer value for a list or combo box.
    ''' </summary>
    Public Class IntItem
    End Class

End Namespace
