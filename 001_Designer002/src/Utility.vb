' Turns on strict type checking for the Utility class declared below.
Option Strict On
Public Class Utility
End Class
