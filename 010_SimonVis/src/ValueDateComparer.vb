' Orders clsValueDate entries by their Datum values, earliest first, for sorting.
Imports SiMon_Classes

Public Class ValueDateComparer
    Implements IComparer(Of clsValueDate)

    Public Function Compare(x As clsValueDate, y As clsValueDate) As Integer Implements IComparer(Of clsValueDate).Compare
        Return x.Datum.CompareTo(y.Datum)
    End Function
End Class
