Option Explicit On
Option Strict On

Imports System.Security.Cryptography

''' <summary>
''' Declares no members, so it holds no state and has no behaviour.
''' </summary>
Public Class Class1

End Class
