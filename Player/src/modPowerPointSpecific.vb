' Two program-wide Boolean flags, both False until assigned.
Option Explicit On
Option Strict Off
Public Module modPowerPointSpecific
    Public WithPowerPointViewer As Boolean = False
    Public WithPowerPoint200020002 As Boolean = False
End Module
