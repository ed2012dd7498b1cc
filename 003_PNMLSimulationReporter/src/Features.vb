' Number format for grid cells: at least one integer digit, up to two decimals.
Option Explicit On
Option Strict On

Module Features
    Friend Const DoubleFormat As String = "#######0.##"
End Module
