' Stand-in for Microsoft.Office.Core (the shared Office type library, office.dll): only the tri-state values that
' TalveLor passes to PowerPoint.

Namespace Microsoft.Office.Core

    ''' <summary>
    ''' Office's three-state flag; only the two values the callers pass.
    ''' </summary>
    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
    End Enum

End Namespace
