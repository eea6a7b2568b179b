''' <summary>
''' Two-valued scope enumeration: SharedComputer is implicitly 0 and Personal is 1.
''' </summary>
Public Enum DriveProfileScope
    SharedComputer
    Personal
End Enum
