' Stand-in for AutoCAD, the host program that loads the plug-in; not a rebuild of it. It holds
' just the members that the plug-in and the other stand-ins call, with a drawing kept in memory
' and a command line that writes to the console.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.Runtime
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    <Flags>
    Public Enum CommandFlags
        NoPaperSpace = 1
        NoBlockEditor = 2
    End Enum

    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        ''' <summary>
        ''' Both arguments are ignored here, whereas the AutoCAD attribute keeps the command's
        ''' global name and flags.
        ''' </summary>
        Public Sub New(globalName As String, flags As CommandFlags)
        End Sub
    End Class

    Public Class Exception
        Inherits System.Exception
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices
    Public Class Document
        ''' <summary>The drawing that commands work on; a caller may start a new one.</summary>
        Public Shared Property Active As New Document
        Public ReadOnly Property Database As New DatabaseServices.Database

        ''' <summary>Writes to the command line.</summary>
        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Geometry
    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure
End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices
    Public Enum OpenMode
        ForRead
    End Enum

    Public Structure ObjectId
        Friend ReadOnly Target As DBObject
        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Target IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return Target.IsErased
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return Target.Database
            End Get
        End Property
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
    End Class

    Public Class Database
        Public ReadOnly Property TransactionManager As New TransactionManager
        Friend ReadOnly Property ModelSpace As New ObjectIdCollection

        ''' <summary>
        ''' AutoCAD's Database has no such method; there, entities go into model space through its
        ''' block table record inside a transaction.
        ''' </summary>
        Public Function AddToModelSpace(entity As Entity) As ObjectId
            entity.Database = Me
            ModelSpace.Add(entity.ObjectId)
            Return entity.ObjectId
        End Function
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable
        ''' <summary>
        ''' The open mode is ignored here.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return id.Target
        End Function
        ''' <summary>
        ''' Empty here; disposing an AutoCAD transaction that was never committed aborts its
        ''' changes.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DBObject
        Public Property Database As Database
        Public Property IsErased As Boolean
        ''' <summary>
        ''' Gives an id for any object, even one never added to a database, whereas AutoCAD gives
        ''' such an object a null ObjectId.
        ''' </summary>
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(Me)
            End Get
        End Property
    End Class

    Public Class Entity
        Inherits DBObject
        Friend ReadOnly DxfName As String
        Public Property Layer As String = "0"
        Protected Sub New(dxfName As String)
            Me.DxfName = dxfName
        End Sub
    End Class

    Public Class Curve
        Inherits Entity
        Public Property Closed As Boolean
        Protected Sub New(dxfName As String)
            MyBase.New(dxfName)
        End Sub
    End Class

    Public Class Line
        Inherits Curve
        Public Property StartPoint As Point3d
        Public Property EndPoint As Point3d
        Public Sub New()
            MyBase.New("LINE")
        End Sub
    End Class

    ''' <summary>A lightweight polyline through its vertices, open or closed.</summary>
    Public Class Polyline
        Inherits Curve
        Public ReadOnly Property Vertices As New List(Of Point3d)
        Public Sub New()
            MyBase.New("LWPOLYLINE")
        End Sub
    End Class

    Public Class Circle
        Inherits Curve
        Public Property Center As Point3d
        Public Property Radius As Double
        Public Sub New()
            MyBase.New("CIRCLE")
            Closed = True
        End Sub
    End Class

    Public Class DBPoint
        Inherits Entity
        Public Property Position As Point3d
        Public Sub New()
            MyBase.New("POINT")
        End Sub
    End Class

    Public Class BlockReference
        Inherits Entity
        Public Property Name As String
        Public Property Position As Point3d
        ''' <summary>In radians.</summary>
        Public Property Rotation As Double
        Public ReadOnly Property AttributeCollection As New ObjectIdCollection
        Public Sub New()
            MyBase.New("INSERT")
        End Sub
    End Class

    Public Class AttributeReference
        Inherits DBObject
        Public Property Tag As String
        Public Property TextString As String
    End Class

    Public Class DBText
        Inherits Entity
        Public Property Position As Point3d
        Public Property TextString As String
        Public Sub New()
            MyBase.New("TEXT")
        End Sub
    End Class

    Public Class MText
        Inherits Entity
        Public Property Location As Point3d
        Public Property Contents As String
        Public Sub New()
            MyBase.New("MTEXT")
        End Sub
    End Class
End Namespace
