Namespace ELBEFEN.Dravimex.Tools.UI.Mdi

    ''' <summary>
    ''' What a point of the MDI area hits (ITabbedMdiView.GetHitTest). Values equal the Win32
    ''' WM_NCHITTEST codes, so a result can be handed back from that message.
    ''' </summary>
    Public Enum WindowHitTestRegions As Integer
        Transparent = -1
        Nowhere = 0
        Client = 1
        Caption = 2
    End Enum

End Namespace
