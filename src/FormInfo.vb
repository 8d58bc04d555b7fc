' Stores the form passed to its constructor in a private field.
Option Strict On
Option Explicit On 
Imports System.Windows.Forms

Namespace Rpg
Public Class FormInfo
    Private frm As Form

    Public Sub New(ByVal ifrm As Form)
        frm = ifrm
    End Sub

End Class
End Namespace
