' Stand-in for the SolidWorks API's constants and add-in interface (SolidWorks.Interop.swconst,
' SolidWorks.Interop.swpublished): SolidWorks is not to be had here, and this lets the add-in run.
' Only the members that the add-in uses.
Namespace SolidWorks.Interop.swconst

    Public Enum swUserPreferenceToggle_e
        swInputDimValOnCreate
    End Enum

    Public Enum swDocumentTypes_e
        swDocPART = 1
    End Enum

End Namespace

Namespace SolidWorks.Interop.swpublished

    ''' <summary>
    ''' What SolidWorks calls on an add-in when it loads and unloads it.
    ''' </summary>
    Public Interface ISwAddin
        Function ConnectToSW(ByVal ThisSW As Object, ByVal Cookie As Integer) As Boolean
        Function DisconnectFromSW() As Boolean
    End Interface

End Namespace
