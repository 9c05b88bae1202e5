Option Explicit On

Module Proc
    ''' <summary>UBound of the array, or -1 for Nothing.</summary>
    Public Function GetUbound(ByVal arr As Array) As Integer
        If arr Is Nothing Then Return -1
        Return UBound(arr)
    End Function
End Module
