' Part of the host stand-in, written from the project's calls: prompt options and prompt results of the
' editor (points, entities, numbers, distances, selections).

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        None = 5000
        Modeless = 5027
        Other = 5028
        OK = 5100
        Keyword = -5005
        Cancel = -5002
        [Error] = -5001
    End Enum

    Public MustInherit Class PromptOptions
        Protected Sub New(message As String)
            Me.Message = message
        End Sub

        Public Property Message As String
    End Class

    Public Class PromptPointOptions
        Inherits PromptOptions

        Public Sub New()
            MyBase.New("")
        End Sub

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property AllowNone As Boolean
        Public Property UseBasePoint As Boolean
        Public Property BasePoint As Point3d
        ''' <summary>Only changes how the rubber band is drawn in the host; nothing is drawn here.</summary>
        Public Property UseDashedLine As Boolean
    End Class

    Public Class PromptEntityOptions
        Inherits PromptOptions

        Friend ReadOnly AllowedClasses As New List(Of KeyValuePair(Of Type, Boolean))
        ''' <summary>
        ''' Unlike AutoCAD, which throws when AddAllowedClass is called before SetRejectMessage,
        ''' this stub keeps a default reject message, so the calls may come in either order.
        ''' </summary>
        Friend RejectMessage As String = "The object is not of an allowed type."

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property AllowNone As Boolean
        Public Property AllowObjectOnLockedLayer As Boolean

        Public Sub SetRejectMessage(message As String)
            RejectMessage = message
        End Sub

        ''' <summary>Limits the pick to entities of the type (exactly that type when exactMatch).</summary>
        Public Sub AddAllowedClass(type As Type, exactMatch As Boolean)
            AllowedClasses.Add(New KeyValuePair(Of Type, Boolean)(type, exactMatch))
        End Sub
    End Class

    Public MustInherit Class PromptNumericalOptions
        Inherits PromptOptions

        Protected Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property AllowNone As Boolean
        Public Property AllowNegative As Boolean = True
        Public Property AllowZero As Boolean = True
        Public Property UseDefaultValue As Boolean
        ''' <summary>Whether any text may be typed (the stand-in's number prompts take numbers only).</summary>
        Public Property AllowArbitraryInput As Boolean
    End Class

    Public Class PromptDoubleOptions
        Inherits PromptNumericalOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property DefaultValue As Double
    End Class

    Public Class PromptIntegerOptions
        Inherits PromptNumericalOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property DefaultValue As Integer
    End Class

    Public Class PromptDistanceOptions
        Inherits PromptNumericalOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property DefaultValue As Double
        Public Property UseBasePoint As Boolean
        Public Property BasePoint As Point3d
        Public Property UseDashedLine As Boolean
    End Class

    Public Class PromptSelectionOptions
        Inherits PromptOptions

        Public Sub New()
            MyBase.New("")
        End Sub

        Public Property MessageForAdding As String
        ''' <summary>A selection never holds an object twice here.</summary>
        Public Property AllowDuplicates As Boolean
    End Class

    ' ---- results ----

    Public Class PromptResult
        Friend Sub New(status As PromptStatus)
            Me.Status = status
        End Sub

        Public ReadOnly Property Status As PromptStatus
    End Class

    Public Class PromptPointResult
        Inherits PromptResult

        Friend Sub New(status As PromptStatus, value As Point3d)
            MyBase.New(status)
            Me.Value = value
        End Sub

        Public ReadOnly Property Value As Point3d
    End Class

    Public Class PromptEntityResult
        Inherits PromptResult

        Friend Sub New(status As PromptStatus, id As ObjectId, picked As Point3d)
            MyBase.New(status)
            ObjectId = id
            PickedPoint = picked
        End Sub

        Public ReadOnly Property ObjectId As ObjectId
        Public ReadOnly Property PickedPoint As Point3d
    End Class

    Public Class PromptNestedEntityResult
        Inherits PromptEntityResult

        ''' <summary>
        ''' Unlike AutoCAD's nested result, which also gives the containers and the transform of the
        ''' pick, this stub's carries only the status, the entity and the picked point.
        ''' </summary>
        Friend Sub New(status As PromptStatus, id As ObjectId, picked As Point3d)
            MyBase.New(status, id, picked)
        End Sub
    End Class

    Public Class PromptDoubleResult
        Inherits PromptResult

        Friend Sub New(status As PromptStatus, value As Double)
            MyBase.New(status)
            Me.Value = value
        End Sub

        Public ReadOnly Property Value As Double
    End Class

    Public Class PromptIntegerResult
        Inherits PromptResult

        Friend Sub New(status As PromptStatus, value As Integer)
            MyBase.New(status)
            Me.Value = value
        End Sub

        Public ReadOnly Property Value As Integer
    End Class

    Public Class PromptSelectionResult
        Inherits PromptResult

        Friend Sub New(status As PromptStatus, value As SelectionSet)
            MyBase.New(status)
            Me.Value = value
        End Sub

        Public ReadOnly Property Value As SelectionSet
    End Class

End Namespace
