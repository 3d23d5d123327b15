''' <summary>
''' Declares six delegate types fixing handler signatures that take a Collection, a Collection with
''' two integers and a Bitmap, a string with a nested Delegate, a DialogResult, or a Boolean; there
''' is no state or logic.
''' </summary>
Public Module UiCallbacks

    Public Delegate Sub CollectionHandler(ByVal clList As Collection)

    Public Delegate Sub ImageDrawHandler(ByVal clList As Collection, ByVal imgX As Integer, ByVal imgY As Integer, ByVal bm As Bitmap)

    Public Delegate Sub MessageReturnHandler(ByVal value As String, ByVal dlgReturnMSG As [Delegate])

    Public Delegate Sub DialogResultHandler(ByVal result As DialogResult, ByVal value As String)

    Public Delegate Sub BoolValueHandler(ByVal value As Boolean)

    Public Delegate Sub CollectionOkHandler(ByVal clList As Collection, ByVal OKEnable As Boolean)

End Module
