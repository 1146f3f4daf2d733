Public Class Util
    ''' <summary>
    ''' Shows the child inside the ribbon window as an MDI child. If a window of the same kind is
    ''' already open there, that one is brought to the front and the new one is not shown.
    ''' </summary>
    Public Shared Sub launchRibbon(ByVal parent As Form, ByVal child As Form)
        For Each frm As Form In parent.MdiChildren
            If frm IsNot child AndAlso frm.GetType() Is child.GetType() Then
                frm.Activate()
                Return
            End If
        Next
        child.MdiParent = parent
        child.Show()
    End Sub
End Class
