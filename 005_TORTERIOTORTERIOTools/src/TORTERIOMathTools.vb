Imports Autodesk.AutoCAD.Geometry

''' <summary>Rechenhilfen für Punkte.</summary>
Public Module TORTERIOMathTools

    ''' <summary>Abstand zweier Punkte in der XY-Ebene (Z wird nicht berücksichtigt).</summary>
    Public Function getDistance2D(P1 As Point3d, P2 As Point3d) As Double
        Return Math.Sqrt((P2.X - P1.X) ^ 2 + (P2.Y - P1.Y) ^ 2)
    End Function

End Module
