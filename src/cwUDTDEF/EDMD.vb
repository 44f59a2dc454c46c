Option Explicit On

Namespace EDMD

    Public Class EDMDMain
        ''' <summary>True for an EDMD (IDX) file, known by its extension.</summary>
        Public Shared Function IsEDMDFile(ByVal path As String) As Boolean
            Return Not String.IsNullOrEmpty(path) AndAlso IO.Path.GetExtension(path).Equals(".idx", StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

End Namespace
