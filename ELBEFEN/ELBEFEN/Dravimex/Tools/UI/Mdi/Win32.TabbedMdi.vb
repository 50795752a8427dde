' Internal enums hold Win32 constants: SetWindowPos flags, activation states and the window-style
' index for reading or setting window long values.
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Security.Permissions


Namespace ELBEFEN.Dravimex.Tools.UI.Mdi
#Region "FRAMECHANGED flags"
    <Flags()> _
    Friend Enum SWPFlags
        ''' <summary>
        ''' Each flag is a single bit, so several combine with Or.
        ''' </summary>
        SWP_NOSIZE = 1
        SWP_NOMOVE = 2
        SWP_NOZORDER = 4
        SWP_NOREDRAW = 8
        SWP_NOACTIVATE = 16
        SWP_FRAMECHANGED = 32
        ' The frame changed: send WM_NCCALCSIZE
    End Enum
#End Region

    Friend Enum WAFlags
        WA_ACTIVE = 1
        WA_CLICKACTIVE = 2
    End Enum

    Friend Enum GWLIndex
        GWL_STYLE = -16
    End Enum

    
End Namespace
