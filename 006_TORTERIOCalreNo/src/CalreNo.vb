Module Declarations
    Public Const AcadStateMaxWait As Int16 = 5
    Public Const AcadStateLoopTime As Int16 = 1

End Module

#Region "  Global Classes"

Class TypeRahmenAtts

    Public BlName As String 'Name of Block
    Public BlGroup As String 'DB - Entry : Group belonging to, XCLUB-Variable - Group
    Public BlWipeOut As Integer 'Wipeout behind Block  

    Public BlRotate As Double 'drwawing Angle - used for Rotate command
    Public BlScale As Double 'drwawing Scale - used for XScale & YScale

    Public BlSort As String 'Sorting code
    Public BlScaleToPlanscale As Integer 'Scale Attribute with Planscale

    Public BlOutputToAscii As Integer 'output in Stammdaten Textfile
    Public BlAutoRotate As Short

    Public BlAutoRotateAngle As Double 'Angle to be used when AutoRotate

    Public BlIsLabel As Short ' Block language is Label

    Public AttPosHold As Short ' Sichern der Attributposition

    ''' <summary>
    ''' Only planscale scaling and text-file output start switched on; BlName, BlGroup and BlSort
    ''' stay Nothing, and BlRotate and BlScale stay 0 until set.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        BlScaleToPlanscale = 1
        BlOutputToAscii = 1
        BlAutoRotate = 0
        BlAutoRotateAngle = 0
        BlIsLabel = 0
        AttPosHold = 0
    End Sub
    ''' <summary>
    ''' Every new record gets these defaults, since the initializer is only called from here.
    ''' </summary>
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

End Class


#End Region
