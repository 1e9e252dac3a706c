' Declares the native AutoCAD entry points that this add-in calls directly, together with two
' small helpers for entities and geometry. The helpers catch or avoid exceptions, so callers get a
' status flag or a vector back instead of handling exceptions themselves.
Imports TORTERIO.TORTERIOTools
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Interop
Imports Autodesk.AutoCAD.Interop.Common
Imports System.Runtime.InteropServices


Friend Module AcadVersionSpecific
    ''' <summary>
    ''' ProgID used to reach the Visual LISP ActiveX automation object.
    ''' </summary>
    Public Const LispActiveXName As String = "VL.Application.16"

    ''' <summary>
    ''' The entry point is the decorated C++ export name in acad.exe, so the call goes through with
    ''' Cdecl and a Unicode command string.
    ''' </summary>
    <DllImport("acad.exe", EntryPoint:="?acedPostCommand@@YAHPB_W@Z", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function acedPostCommand(ByVal CommandStr As String) As Integer
    End Function

    ''' <summary>
    ''' The ads name is written into the caller's Name array for the given ObjectId, and the integer
    ''' result is the native error status.
    ''' </summary>
    <DllImport("acdb17.dll", EntryPoint:="?acdbGetAdsName@@YA?AW4ErrorStatus@Acad@@AAY01JVAcDbObjectId@@@Z", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function acdbGetAdsName(ByVal Name() As Long, ByVal ObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId) As Integer
    End Function

    ''' <summary>
    ''' Both arguments are raw native pointers (the block reference and the filter), typically taken
    ''' from the UnmanagedObject of the managed wrappers.
    ''' </summary>
    Public Declare Auto Function addClipFilter Lib "acdb17.dll" Alias "?addFilter@AcDbIndexFilterManager@@YA?AW4ErrorStatus@Acad@@PAVAcDbBlockReference@@PAVAcDbFilter@@@Z" (ByVal pBlkRef As System.IntPtr, ByVal pFilter As System.IntPtr) As IntPtr

    '  DLL-Aufruf um ein Drawing unabhängig von der aktuellen Zeichnung anzeigen zu lassen
    <DllImport("acdb17.dll", EntryPoint:="?acdbDisplayPreviewFromDwg@@YA_NPB_WPAXPBK@Z", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function acdbDisplayPreviewFromDwg(ByVal FileName As String, ByVal Hwnd As IntPtr, ByRef BackColor As Integer) As Integer
    End Function

  ''' <summary>
  ''' Returns True when Highlight or Unhighlight completed and False when either threw, so the
  ''' caller never sees the exception.
  ''' </summary>
  Public Function setObjectHighlight(ByRef Ent As Entity, ByVal HighLight As Boolean) As Boolean
    setObjectHighlight = True
    Try
      If HighLight Then
        Ent.Highlight()
      Else
        Ent.Unhighlight()
      End If
    Catch ex As System.Exception
      setObjectHighlight = False
    End Try
  End Function

  ''' <summary>
  ''' The vector runs from ToPoint to FromPoint, because GetVectorTo is called on ToPoint; for From
  ''' (0,0,0) and To (2,0,0) the result is (-2,0,0).
  ''' </summary>
  Public Function TORTERIOGetVectorTo(ByRef FromPoint As Geometry.Point3d, ByRef ToPoint As Geometry.Point3d) As Geometry.Vector3d
    TORTERIOGetVectorTo = ToPoint.GetVectorTo(FromPoint)
  End Function

End Module
