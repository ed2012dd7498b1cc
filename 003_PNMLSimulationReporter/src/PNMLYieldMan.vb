' Defines the shape of a true-or-false test applied to one PNMLCase.
Imports PNML

Public Delegate Function PNMLCasePropertyDelegate(ByVal tokenCase As PNMLCase) As Boolean
