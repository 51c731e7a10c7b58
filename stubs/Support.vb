' Stand-in for the two members of the VB6 compatibility library
' (Microsoft.VisualBasic.Compatibility.VB6.Support) that VbScreen calls; that library is not to be
' had here.
Namespace Global.Microsoft.VisualBasic.Compatibility.VB6
    Public Module Support
        ''' <summary>A copy of the font under another face name.</summary>
        Public Function FontChangeName(ByVal CurrentFont As Font, ByVal Name As String) As Font
            Return New Font(Name, CurrentFont.SizeInPoints, CurrentFont.Style, GraphicsUnit.Point)
        End Function

        ''' <summary>A copy of the font at another size in points.</summary>
        Public Function FontChangeSize(ByVal CurrentFont As Font, ByVal Size As Single) As Font
            Return New Font(CurrentFont.FontFamily, Size, CurrentFont.Style, GraphicsUnit.Point)
        End Function
    End Module
End Namespace
