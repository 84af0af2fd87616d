' Stand-in for the CAD host: a plain renderer that draws the model-space lines in black, through a
' pinhole camera, on the device's background colour. Visual style and render mode are kept only.
Imports System.Drawing
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.GraphicsInterface

    Public Enum VisualStyleType
        Realistic
        XRay
        Gouraud
        Wireframe3D
        FlatWithEdges
        Hidden
        Conceptual
        ShadesOfGray
    End Enum

    Public Class VisualStyle
        Public ReadOnly Type As VisualStyleType

        Public Sub New(type As VisualStyleType)
            Me.Type = type
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.GraphicsSystem

    Public Enum RenderMode
        FlatShaded
    End Enum

    Public Enum RendererType
        [Default]
    End Enum

    Public Class Manager
        Private ReadOnly current As ViewTableRecord

        Friend Sub New(current As ViewTableRecord)
            Me.current = current
        End Sub

        ''' <summary>Copies the current view into the view; this host has one viewport.</summary>
        Public Sub SetViewFromViewport(view As View, viewport As Integer)
            view.SetView(current.Target + current.ViewDirection, current.Target, current.UpVector, current.Width, current.Height)
        End Sub

        Public Function CreateAutoCADOffScreenDevice() As Device
            Return New Device
        End Function

        Public Function CreateAutoCADModel() As Model
            Return New Model
        End Function
    End Class

    Public Class Model
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Device
        Implements IDisposable
        Public Property DeviceRenderType As RendererType
        Public Property BackgroundColor As Color

        ''' <summary>
        ''' Does nothing in this stub, so the picture size comes only from the area passed to
        ''' GetSnapshot; in AutoCAD it sets the device's size.
        ''' </summary>
        Public Sub OnSize(size As Size)
        End Sub

        Public Sub Add(view As View)
            view.Device = Me
        End Sub

        Public Sub [Erase](view As View)
            view.Device = Nothing
        End Sub

        ''' <summary>
        ''' Does nothing here, and the picture is drawn only when GetSnapshot is called; in AutoCAD
        ''' it redraws the device's views.
        ''' </summary>
        Public Sub Update()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class View
        Implements IDisposable
        Public Property VisualStyle As GraphicsInterface.VisualStyle
        Public Property Mode As RenderMode
        Public ReadOnly Property Position As Point3d
        Public ReadOnly Property Target As Point3d
        Public ReadOnly Property UpVector As Vector3d
        Public ReadOnly Property FieldWidth As Double
        Public ReadOnly Property FieldHeight As Double
        Friend Device As Device
        Private ReadOnly drawn As New List(Of BlockTableRecord)

        Public Sub SetView(position As Point3d, target As Point3d, upVector As Vector3d, fieldWidth As Double, fieldHeight As Double)
            _Position = position
            _Target = target
            _UpVector = upVector
            _FieldWidth = fieldWidth
            _FieldHeight = fieldHeight
        End Sub

        Public Sub Add(block As BlockTableRecord, model As Model)
            drawn.Add(block)
        End Sub

        Public Sub EraseAll()
            drawn.Clear()
        End Sub

        ''' <summary>
        ''' Draws each line through a pinhole at Position looking at Target; the field's width and
        ''' height at the target's distance fill the picture.
        ''' </summary>
        Public Function GetSnapshot(area As Rectangle) As Bitmap
            Dim look As Vector3d = Target - Position
            Dim distance As Double = look.Length
            Dim forward As Vector3d = look.GetNormal()
            Dim right As Vector3d = forward.CrossProduct(UpVector).GetNormal()
            Dim up As Vector3d = right.CrossProduct(forward)
            Dim picture As New Bitmap(area.Width, area.Height)
            Using g As Graphics = Graphics.FromImage(picture)
                g.Clear(Device.BackgroundColor)
                For Each block As BlockTableRecord In drawn
                    For Each line As Point3d() In block.Lines
                        Dim ends As New List(Of PointF)
                        For Each p As Point3d In line
                            Dim v As Vector3d = p - Position
                            Dim depth As Double = v.DotProduct(forward)
                            If depth <= 0 Then Exit For
                            ends.Add(New PointF(CSng((0.5 + v.DotProduct(right) * distance / depth / FieldWidth) * area.Width),
                                                CSng((0.5 - v.DotProduct(up) * distance / depth / FieldHeight) * area.Height)))
                        Next
                        If ends.Count = 2 Then g.DrawLine(Pens.Black, ends(0), ends(1))
                    Next
                Next
            End Using
            Return picture
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
