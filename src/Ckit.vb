''' <summary>
''' SolidWorks が読み込むアドイン。部品ドキュメントのメニュー「平歯車作成」から Form3 を開く。
''' </summary>
Public Class Ckit
    Implements ISwAddin

    ''' <summary>
    ''' Shared: the application given to ConnectToSW is reachable from any code until
    ''' DisconnectFromSW clears it.
    ''' </summary>
    Public Shared swApplication As SldWorks

    Public Function ConnectToSW(ByVal ThisSW As Object, ByVal Cookie As Integer) As Boolean Implements ISwAddin.ConnectToSW
        swApplication = ThisSW
        swApplication.SetAddinCallbackInfo2(0, Me, Cookie)
        ' The callback goes by name: the application later invokes "GearMenu" on the object
        ' registered just above, so renaming that method breaks the menu item.
        swApplication.AddMenuItem5(swDocumentTypes_e.swDocPART, Cookie, "平歯車作成", -1, "GearMenu", "", "", Nothing)
        Return True
    End Function

    Public Function DisconnectFromSW() As Boolean Implements ISwAddin.DisconnectFromSW
        swApplication = Nothing
        Return True
    End Function

    ''' <summary>
    ''' メニューのコールバック。平歯車作成ダイアログを開く。
    ''' </summary>
    Public Sub GearMenu()
        Using frm As New Form3
            frm.ShowDialog()
        End Using
    End Sub
End Class
