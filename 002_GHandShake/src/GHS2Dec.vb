' Holds one GBGlobal instance that any code in this assembly can share.
Option Strict Off
Option Explicit On

Imports GBasic

Module GHS2Dec
    Friend GBasicGBGlobal_definst As New GBGlobal()
End Module
