''' <summary>
''' Every font here is created once when the module loads and shared by all callers, including
''' TextBlock's UiFont12 default. Disposing one breaks every other user of it.
''' </summary>
Module UiFonts
    ''' <summary>
    ''' Sizes are in points, the unit this Font constructor uses by default. The fields are not
    ''' ReadOnly, so any caller can replace one, and the new font is then the one that every later
    ''' reader shares.
    ''' </summary>
    Public UiFont9 As Font = New Font("MS UI Gothic", 9)
    Public UiFont10 As Font = New Font("MS UI Gothic", 10)
    Public UiFont11 As Font = New Font("MS UI Gothic", 11)
    Public UiFont12 As Font = New Font("MS UI Gothic", 12)
    Public UiFont13 As Font = New Font("MS UI Gothic", 13)
    Public UiFont14 As Font = New Font("MS UI Gothic", 14)
    ''' <summary>
    ''' Bold variants exist only from 14 points upward. Sizes 9 to 13 come in regular style alone.
    ''' </summary>
    Public UiFont14Bold As Font = New Font("MS UI Gothic", 14, FontStyle.Bold)
    Public UiFont16 As Font = New Font("MS UI Gothic", 16)
    Public UiFont16Bold As Font = New Font("MS UI Gothic", 16, FontStyle.Bold)
    Public UiFont18 As Font = New Font("MS UI Gothic", 18)
    Public UiFont18Bold As Font = New Font("MS UI Gothic", 18, FontStyle.Bold)
    Public UiFont20 As Font = New Font("MS UI Gothic", 20)
    Public UiFont20Bold As Font = New Font("MS UI Gothic", 20, FontStyle.Bold)
    Public UiFont22 As Font = New Font("MS UI Gothic", 22)
    Public UiFont22Bold As Font = New Font("MS UI Gothic", 22, FontStyle.Bold)
    Public UiFont24 As Font = New Font("MS UI Gothic", 24)
    Public UiFont24Bold As Font = New Font("MS UI Gothic", 24, FontStyle.Bold)
    Public UiFont26 As Font = New Font("MS UI Gothic", 26)
    Public UiFont26Bold As Font = New Font("MS UI Gothic", 26, FontStyle.Bold)

    '終了時にすべてのフォントを破棄する(この後はどのフォントも使えない)
    Public Sub ReleaseAll()
        ' The array reads each field's current value, so a replaced font is disposed instead of
        ' the original. A field set to Nothing makes Dispose throw. A font field added above must
        ' also be listed here, or it is never released.
        For Each f As Font In New Font() {UiFont9, UiFont10, UiFont11, UiFont12, UiFont13, UiFont14, UiFont14Bold, UiFont16, UiFont16Bold, UiFont18, UiFont18Bold, UiFont20, UiFont20Bold, UiFont22, UiFont22Bold, UiFont24, UiFont24Bold, UiFont26, UiFont26Bold}
            f.Dispose()
        Next
    End Sub
End Module
