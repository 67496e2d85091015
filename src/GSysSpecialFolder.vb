''' <summary>
''' GSystem's SysSpecialFolder; no member of it is called yet.
''' </summary>
Public Class GSysSpecialFolder
End Class
