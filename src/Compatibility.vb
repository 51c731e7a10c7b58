''' <summary>
''' Text measuring for the menu and the HUD.
''' </summary>
Module Compatibility
    ''' <summary>
    ''' The width in pixels of Text drawn in font on g.
    ''' </summary>
    Public Function TextWidth(ByVal g As Graphics, ByVal font As Font, ByVal Text As String) As Single
        Return g.MeasureString(Text, font).Width
    End Function

    ''' <summary>
    ''' The height in pixels of Text drawn in font on g.
    ''' </summary>
    Public Function TextHeight(ByVal g As Graphics, ByVal font As Font, ByVal Text As String) As Single
        Return g.MeasureString(Text, font).Height
    End Function
End Module
