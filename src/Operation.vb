' Numbers the operations 0 to 4, where INVALID is 0, any uninitialized Operation's default.
Option Strict On
Option Explicit On

Imports System
Public Enum Operation
    INVALID = 0
    QUERY = 1
    REPLY = 2
    SETIT = 3
    RETVAL = 4
End Enum
