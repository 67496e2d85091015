' Holds a fixed login username and password as assembly-wide constants.
Option Explicit On
Option Strict On

Imports System

Module GPassword

    Friend Const G7LOGIN_USERNAME As String = "GAdmin"
    Friend Const G7LOGIN_PASSWORD As String = "<password>"

End Module
