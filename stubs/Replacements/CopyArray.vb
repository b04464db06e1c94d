' Replacement for the VB6 compatibility library's Support.CopyArray, which can't be had here:
' it returns a copy of the array.
Namespace Global.Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support

        Public Function CopyArray(ByVal Source As Array) As Array
            Return CType(Source.Clone(), Array)
        End Function

    End Module

End Namespace
