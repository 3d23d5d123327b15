' Declares a class with no state whose constructor only calls the base constructor.
Option Strict On
Option Explicit On
Public Class EmptyRecord

    Public Sub New()
        MyBase.New()
    End Sub
End Class
