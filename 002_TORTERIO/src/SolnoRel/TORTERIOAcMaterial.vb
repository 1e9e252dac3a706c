' Material helpers that forward every call unchanged to SolnoRel.AcadVersionSpecific and return
' its result, so material creation and assignment are done there. Both createMaterial overloads
' take an open transaction and the target database.
Imports System.Drawing
Imports Autodesk.AutoCAD.DatabaseServices

Namespace SolnoRel
Public Class TORTERIOAcMaterial

Public Shared Function createMaterial(ByRef TrAct As Transaction, _
                                      ByRef AcadDocDB As Database, _
                                      MatName As String, _
                                      MatColor As Color, _
                                      Specular As Double) As ObjectId
    Return SolnoRel.AcadVersionSpecific.createMaterial(TrAct, AcadDocDB, MatName, MatColor, Specular)
End Function

''' <summary>
''' Adds a texture file name and a flag for using that texture as a bump map. Everything else
''' matches the plain overload.
''' </summary>
Public Shared Function createMaterial(ByRef TrAct As Transaction, _
                                      ByRef AcadDocDB As Database, _
                                      MatName As String, _
                                      MatColor As Color, _
                                      Specular As Double, _
                                      TextureFileName As String, _
                                      UseTextureAsBump As Boolean) As ObjectId
    Return SolnoRel.AcadVersionSpecific.createMaterial(TrAct, AcadDocDB, MatName, MatColor, Specular, TextureFileName, UseTextureAsBump)
End Function

''' <summary>
''' Returns the Boolean from AcadVersionSpecific.setMaterial without further checks.
''' </summary>
Public Shared Function setMaterial(ByRef Ent As Entity, _
                                   ByRef MatID As ObjectId) As Boolean
    Return SolnoRel.AcadVersionSpecific.setMaterial(Ent, MatID)
End Function

End Class
End Namespace
