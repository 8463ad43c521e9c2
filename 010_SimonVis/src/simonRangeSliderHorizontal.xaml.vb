' Declares the class simonRangeSliderHorizontal with no members, fields or logic of its own.
Imports System.Windows

Public Class simonRangeSliderHorizontal
End Class
