' Stand-in for the CAD host: the drawing database, holding the current view and the model-space
' lines read from the drawing file.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead
    End Enum

    Public Class DBObject
    End Class

    Public Structure ObjectId
        Friend ReadOnly Target As DBObject

        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub
    End Structure

    ''' <summary>The current view: Target and UpVector are the stand-in's own, for the renderer.</summary>
    Public Class ViewTableRecord
        Inherits DBObject
        Public Property ViewDirection As Vector3d
        Public Property Width As Double
        Public Property Height As Double
        Friend Target As Point3d
        Friend UpVector As Vector3d
    End Class

    Public Class BlockTableRecord
        Inherits DBObject
        Public Const ModelSpace As String = "*Model_Space"
        Friend ReadOnly Lines As New List(Of Point3d())
    End Class

    Public Class BlockTable
        Inherits DBObject
        Friend ReadOnly Records As New Dictionary(Of String, BlockTableRecord)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Return New ObjectId(Records(name))
            End Get
        End Property
    End Class

    Public Class Database
        Public ReadOnly BlockTableId As ObjectId
        Public ReadOnly TransactionManager As New TransactionManager
        Friend ReadOnly ModelSpace As New BlockTableRecord

        Friend Sub New()
            Dim table As New BlockTable
            table.Records(BlockTableRecord.ModelSpace) = ModelSpace
            BlockTableId = New ObjectId(table)
        End Sub
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable

        ''' <summary>
        ''' Returns the object held in the id whatever the mode; AutoCAD opens it in that mode and
        ''' throws on changes to an object opened for read.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return id.Target
        End Function

        Public Sub Commit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
