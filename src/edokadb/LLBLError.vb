' Defines an error code enumeration whose only member, AllOk, has the value zero.
Option Strict On
Option Explicit On

Namespace edokadb
    Public Enum LLBLError As Integer
        AllOk = 0

    End Enum
End Namespace
