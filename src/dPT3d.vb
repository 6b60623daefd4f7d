Namespace pelritoMaths
    ''' <summary>A 3D point, built from a JFL _GEOM text "X,Y,Z"; a part that is absent is 0.</summary>
    Public Class dPT3d
        Public X As Double
        Public Y As Double
        Public Z As Double

        Public Sub New(ByVal sGeom As String)
            X = Val(getCSVField(0, sGeom, ","))
            Y = Val(getCSVField(1, sGeom, ","))
            Z = Val(getCSVField(2, sGeom, ","))
        End Sub
    End Class
End Namespace
