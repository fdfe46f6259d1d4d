' Defines two address methods as integers: DHCPADDR is 0 and STATICADDR is 1.
Option Strict On
Option Explicit On

Imports System
Public Enum AddrMethod
    DHCPADDR = 0
    STATICADDR = 1
End Enum
