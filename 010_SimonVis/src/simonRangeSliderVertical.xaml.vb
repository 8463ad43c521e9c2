' Declares the class simonRangeSliderVertical with no members, fields or logic of its own.
Imports System.Windows

Public Class simonRangeSliderVertical

End Class
