' Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.Colors): ByLayer, ByBlock, ACI and RGB colours.
Namespace Colors
    Public Enum ColorMethod
        ByLayer = 192
        ByBlock = 193
        ByColor = 194
        ByAci = 195
    End Enum

    Public Class Color
        ' RGB of the ACI colours 1 to 9; the stand-in knows no other index.
        Private Shared ReadOnly AciRgb As Integer() = {&HFF0000, &HFFFF00, &HFF00, &HFFFF, &HFF, &HFF00FF, &HFFFFFF, &H808080, &HC0C0C0}

        Public ReadOnly Property ColorMethod As ColorMethod
        Public ReadOnly Property ColorIndex As Short
        Public ReadOnly Property ColorValue As System.Drawing.Color

        Private Sub New(method As ColorMethod, index As Short, rgb As Integer)
            ColorMethod = method
            ColorIndex = index
            ColorValue = System.Drawing.Color.FromArgb(255, System.Drawing.Color.FromArgb(rgb))
        End Sub

        Public Shared Function FromRgb(red As Byte, green As Byte, blue As Byte) As Color
            Return New Color(ColorMethod.ByColor, 0, (CInt(red) << 16) Or (CInt(green) << 8) Or blue)
        End Function

        ''' <summary>ByLayer is index 256 and ByBlock index 0, as in AutoCAD.</summary>
        Public Shared Function FromColorIndex(method As ColorMethod, index As Short) As Color
            Return New Color(method, index, If(index >= 1 AndAlso index <= 9, AciRgb(index - 1), 0))
        End Function
    End Class
End Namespace
