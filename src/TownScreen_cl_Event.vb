' Declares the events TownScreen raises to its host, together with their delegate types.
' DialogOpening and DialogClosed bracket each message box, each fire sequence on the area screen,
' and scene actions and skips. Finished is raised from the title request, the result panel and the
' score screen.
Partial Public Class TownScreen
    '---------------------------------------------------------
    'イベント
    '---------------------------------------------------------
    'ダイアログ表示前
    Public Event DialogOpening As DialogOpeningHandler
    'ダイアログ表示後
    Public Event DialogClosed As DialogClosedHandler
    Public Event Message As MessageHandler
    Public Event Finished As FinishedHandler
    Public Event Cancelled As CancelledHandler
    Public Event Refreshed As RefreshedHandler
    Public Event Saved As SavedHandler
    Public Event PopupRequested As PopupHandler

    Public Delegate Sub DialogOpeningHandler()
    Public Delegate Sub DialogClosedHandler()
    Public Delegate Sub MessageHandler(pMSG As String)
    Public Delegate Sub SavedHandler()
    Public Delegate Sub RefreshedHandler()
    Public Delegate Sub PopupHandler(clList As Collection, returnDlgt As UiCallbacks.DialogResultHandler, BackGround As PictureBox)
    Public Delegate Sub FinishedHandler()
    Public Delegate Sub CancelledHandler()
End Class
