Option Strict Off
Option Explicit On

''' <summary>
''' Any one-string Sub fits; Control.Invoke can run it on the UI thread.
''' </summary>
Public Delegate Sub StatusInvoker(ByVal t As String)
