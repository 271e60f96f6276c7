' Sorts FileInfo objects by creation time, newest first, through the non-generic IComparer
' interface.
Imports System.IO
Public Class clsCompareFileInfo
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim FileInfo1 As FileInfo = CType(x, FileInfo)
        Dim FileInfo2 As FileInfo = CType(y, FileInfo)
        ' Arguments are swapped, so a later-created x gives a negative result and sorts earlier.
        Return DateTime.Compare(FileInfo2.CreationTime, FileInfo1.CreationTime)
    End Function

End Class
