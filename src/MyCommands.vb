' Makes stereo image pairs of model space from the current perspective viewport. They can be saved
' as two PNGs or merged into one anaglyph PNG. AnaglyphOpt and Anaglyph store their answers in the
' public fields, so each later prompt offers the last value as its default. Anaglyph checks for
' perspective, asks for eye distance, width and visual style, and builds the output path from the
' drawing's folder and name. It then calls SnapShot, which renders the view offscreen twice, once
' from each side of the camera.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsSystem
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Public Class MyCommands
    ''' <summary>
    ''' -99 is a marker for "not set yet": on first use Anaglyph replaces it with one tenth of the
    ''' view direction's length, e.g. a length of 500 gives 50.
    ''' </summary>
    Public eyedist As Double = -99
    ''' <summary>
    ''' Scales how far the target moves with each eye: 0 keeps one shared target, 1 shifts the
    ''' target by the full eye offset, and negative values move it the opposite way.
    ''' </summary>
    Public eyeplane As Double = 0
    ''' <summary>
    ''' Output width in pixels; SnapShot derives the height from the viewport's aspect ratio.
    ''' </summary>
    Public specWidth As Integer = 1200
    ''' <summary>
    ''' Holds one of the keywords offered by Anaglyph, which its Select Case turns into a visual
    ''' style type.
    ''' </summary>
    Public visStyle As String = "Realistic"
    ''' <summary>
    ''' When True, SnapShot saves the -L and -R images and skips the merged -ANA image.
    ''' </summary>
    Public keepLR As Boolean = False

    ''' <summary>
    ''' Only an OK status overwrites a field, so pressing Enter (status None) keeps the current
    ''' value. Cancel at the first prompt ends the command before the second prompt.
    ''' </summary>
    <CommandMethod("RaldeRio", "AnaglyphOptions", "AnaglyfMožnosti", CommandFlags.Session)> _
    Public Sub AnaglyphOpt()
        ' nastaveni parametru
        Dim adoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim ed As Editor = adoc.Editor

        Dim eo As Autodesk.AutoCAD.EditorInput.PromptDoubleOptions
        ' The prompt shows the current factor as the default, so Enter means "keep it".
        eo = New Autodesk.AutoCAD.EditorInput.PromptDoubleOptions(vbNewLine & "View plane-shift factor +/- <" & eyeplane.ToString("0.00") & ">: ")
        With eo
            .AllowNegative = True
            .AllowZero = True
            .AllowNone = True
        End With
        Dim er As Autodesk.AutoCAD.EditorInput.PromptDoubleResult
        er = ed.GetDouble(eo)
        If er.Status = PromptStatus.OK Then eyeplane = er.Value
        If er.Status = PromptStatus.Cancel Then Exit Sub

        Dim tk As String
        ' Converts the flag into the keyword text shown as the default in the next prompt.
        If keepLR Then tk = "Yes" Else tk = "No"

        Dim ko As PromptKeywordOptions = New PromptKeywordOptions(vbNewLine & "Keep separate L/R images (no anaglyph)? <" & tk & ">: ")
        ko.AllowNone = True
        ko.Keywords.Add("Yes")
        ko.Keywords.Add("No")
        Dim kr As PromptResult = ed.GetKeywords(ko)
        If kr.Status = PromptStatus.OK Then
            If kr.StringResult = "Yes" Then keepLR = True
            If kr.StringResult = "No" Then keepLR = False
        End If
        If kr.Status = PromptStatus.Cancel Then Exit Sub

    End Sub

    ''' <summary>
    ''' Runs in the session context and needs a viewport already set to a perspective camera.
    ''' </summary>
    <CommandMethod("RaldeRio", "Anaglyph", "Anaglyf", CommandFlags.Session)> _
     Public Sub Anaglyph()
        ' Hlavni cast programu. Pred tim je nutno nastavit jen Viewport. Kamera by mela byt perspektivni!
        '
        ' vytvoreni prostredi
        Dim adoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim ed As Editor = adoc.Editor

        Dim perspective As Integer = Convert.ToInt32(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("PERSPECTIVE"))
        ' The eye shift needs a perspective camera; the command switches PERSPECTIVE on and exits,
        ' and the user then runs it again.
        If perspective = 0 Then
            MsgBox("Must be in perspective view!" & vbNewLine & "Switching now to perspective - retry or undo.", MsgBoxStyle.Exclamation, "Anaglyph Note")
            Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("PERSPECTIVE", 1)
            Exit Sub
        End If

        Dim vt As Autodesk.AutoCAD.DatabaseServices.ViewTableRecord = ed.GetCurrentView()

        ' The eye distance is derived from the view only while it still holds the -99 marker;
        ' after that the last entered distance is kept.
        If eyedist = -99 Then eyedist = vt.ViewDirection.Length / 10

        ' PromptDistanceOptions - nastaveni parametru
        Dim edo As Autodesk.AutoCAD.EditorInput.PromptDistanceOptions
        ' The distance can be typed or picked as two points, with a dashed rubber-band line during
        ' picking; zero and negative values are refused.
        edo = New Autodesk.AutoCAD.EditorInput.PromptDistanceOptions(vbNewLine & "Eye distance <" & eyedist.ToString("0.00") & ">: ")
        With edo
            .AllowNegative = False
            .AllowZero = False
            .AllowNone = True
            .UseDashedLine = True
        End With
        Dim edr As Autodesk.AutoCAD.EditorInput.PromptDoubleResult
        edr = ed.GetDistance(edo)
        If edr.Status = PromptStatus.OK Then eyedist = edr.Value
        If edr.Status = PromptStatus.Cancel Then Exit Sub

        Dim eo As Autodesk.AutoCAD.EditorInput.PromptIntegerOptions
        eo = New Autodesk.AutoCAD.EditorInput.PromptIntegerOptions(vbNewLine & "Image width in pixels <" & specWidth.ToString & ">: ")
        With eo
            .AllowNegative = False
            .AllowZero = False
            .AllowNone = True
        End With
        Dim er As Autodesk.AutoCAD.EditorInput.PromptIntegerResult
        er = ed.GetInteger(eo)
        If er.Status = PromptStatus.OK Then specWidth = er.Value
        If er.Status = PromptStatus.Cancel Then Exit Sub

        ' Capital letters in the keywords mark their shortcuts, e.g. Y selects "greY".
        Dim ko As PromptKeywordOptions = New PromptKeywordOptions(vbNewLine & "Anaglyph visual style <" & visStyle & ">: ")
        ko.AllowNone = True
        ko.Keywords.Add("Realistic")
        ko.Keywords.Add("Xray")
        ko.Keywords.Add("Gouraud")
        ko.Keywords.Add("Wireframe")
        ko.Keywords.Add("Flat")
        ko.Keywords.Add("Hidden")
        ko.Keywords.Add("Conceptual")
        ko.Keywords.Add("greY")
        Dim kr As PromptResult = ed.GetKeywords(ko)
        If kr.Status = PromptStatus.OK Then visStyle = kr.StringResult
        If kr.Status = PromptStatus.Cancel Then Exit Sub

        Dim vststyp As Autodesk.AutoCAD.GraphicsInterface.VisualStyleType
        ' Each keyword offered above has a Case here, so the stored style name maps to a style
        ' type.
        Select Case visStyle
            Case "Realistic"
                vststyp = Autodesk.AutoCAD.GraphicsInterface.VisualStyleType.Realistic
            Case "Xray"
                vststyp = Autodesk.AutoCAD.GraphicsInterface.VisualStyleType.XRay
            Case "Gouraud"
                vststyp = Autodesk.AutoCAD.GraphicsInterface.VisualStyleType.Gouraud
            Case "Wireframe"
                vststyp = Autodesk.AutoCAD.GraphicsInterface.VisualStyleType.Wireframe3D
            Case "Flat"
                vststyp = Autodesk.AutoCAD.GraphicsInterface.VisualStyleType.FlatWithEdges
            Case "Hidden"
                vststyp = Autodesk.AutoCAD.GraphicsInterface.VisualStyleType.Hidden
            Case "Conceptual"
                vststyp = Autodesk.AutoCAD.GraphicsInterface.VisualStyleType.Conceptual
            Case "greY"
                vststyp = Autodesk.AutoCAD.GraphicsInterface.VisualStyleType.ShadesOfGray
        End Select

        Dim sscesta, ssname As String

        ' DWGPREFIX is the drawing's folder and DWGNAME its file name; joining them and dropping
        ' the last four characters removes ".dwg". For example, "D:\proj\" and "part.dwg" give
        ' "D:\proj\part".
        sscesta = Convert.ToString(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("DWGPREFIX"))   ' adresar a nazev VYKRESu
        ssname = Convert.ToString(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("DWGNAME"))
        sscesta = sscesta & ssname
        ssname = Left(sscesta, Len(sscesta) - 4)                                                                            ' nazev vykresu bez pripony .dwg 

        ' The eye distance is passed in; SnapShot reads keepLR, eyeplane and specWidth straight
        ' from the fields.
        SnapShot(ssname, eyedist, vststyp)

        If keepLR Then
            ed.WriteMessage(vbNewLine & "Stereo saved to " & ssname & "-L|-R.png")
        Else
            ed.WriteMessage(vbNewLine & "Stereo saved to " & ssname & "-ANA.png")
            ' Opens the merged image with the program Windows associates with PNG files.
            Process.Start(ssname & "-ANA.png")
        End If
    End Sub

    ''' <summary>
    ''' Renders the view from a left and a right eye position. The filename argument is a base path
    ''' that gets the -L, -R or -ANA suffix.
    ''' </summary>
    Public Sub SnapShot(ByVal filename As String, ByVal eyedist As Double, ByVal vst As Autodesk.AutoCAD.GraphicsInterface.VisualStyleType)
        Dim adoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim ed As Editor = adoc.Editor
        Dim db As Database = adoc.Database
        Dim gfxMgr As Manager = adoc.GraphicsManager

        'Get the current viewport and view
        Dim cvp As Integer = Convert.ToInt32(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("CVPORT"))
        ' Used only for its height-to-width ratio.
        Dim vsd As Autodesk.AutoCAD.DatabaseServices.ViewTableRecord = ed.GetCurrentView()

        Using gfxView As New View
            Dim fPositionVector As Vector3d
            Dim fSideVector As Vector3d
            Dim fShiftVector As Vector3d
            Dim oPlane As Plane
            Dim fTargetVector As Vector3d
            Dim gfxDevice As Device
            Dim gfxModel As Model
            Dim width As Integer
            Dim height As Integer

            gfxMgr.SetViewFromViewport(gfxView, cvp)
            'Next line is: set style & mode
            gfxView.VisualStyle = New Autodesk.AutoCAD.GraphicsInterface.VisualStyle(vst)
            ' For the grey style the render mode is also switched to flat shading.
            If vst = Autodesk.AutoCAD.GraphicsInterface.VisualStyleType.ShadesOfGray Then gfxView.Mode = RenderMode.FlatShaded
            'Determine the eye offset vector here
            fTargetVector = gfxView.Target.GetAsVector
            fPositionVector = gfxView.Position.GetAsVector
            ' The plane's normal is perpendicular to both the viewing direction and the up vector,
            ' so it points sideways across the view.
            oPlane = New Plane(gfxView.Position, fTargetVector - fPositionVector, gfxView.UpVector)
            fSideVector = oPlane.Normal
            ' Each eye sits half the eye distance from the camera, e.g. 25 units for an eye
            ' distance of 50.
            fShiftVector = fSideVector.MultiplyBy(eyedist / 2)

            gfxDevice = gfxMgr.CreateAutoCADOffScreenDevice
            Using gfxDevice
                width = 1200    'default
                height = 800    'default

                ' The defaults above are always replaced: for a 300 by 200 view and a width of
                ' 1200, the height is 1200 × 200 / 300 = 800.
                width = specWidth
                height = Math.Round(specWidth * (vsd.Height / vsd.Width))
                gfxDevice.OnSize(New System.Drawing.Size(width, height))
                gfxDevice.DeviceRenderType = RendererType.Default
                gfxDevice.BackgroundColor = Color.White
                ' The view must be on the device before the model is added and snapshots are
                ' taken.
                gfxDevice.Add(gfxView)
                gfxDevice.Update()

                gfxModel = gfxMgr.CreateAutoCADModel

                Using gfxModel
                    'Render current block contents (just model space...)

                    Using tr As Transaction = db.TransactionManager.StartTransaction()
                        Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
                        Dim btr As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead)
                        gfxView.Add(btr, gfxModel)
                        tr.Commit()
                    End Using 'tr

                    ' Zjisteni okrajoveho rectanglu
                    ' Snapshot je uzavren v rectanglu

                    Dim oRect = New System.Drawing.Rectangle(0, 0, width, height)

                    ' Moves the camera left by the offset and the target by eyeplane times the
                    ' offset; with eyeplane 0 both eyes aim at the same target.
                    gfxView.SetView(gfxView.Position - fShiftVector, gfxView.Target - (fShiftVector * eyeplane), gfxView.UpVector, gfxView.FieldWidth, gfxView.FieldHeight)
                    Dim bmL = gfxView.GetSnapshot(oRect)
                    If keepLR Then bmL.Save(filename & "-L.png")

                    ' The view now stands at the left eye, so twice the shift reaches the right one.
                    gfxView.SetView(gfxView.Position + fShiftVector * 2, gfxView.Target + (fShiftVector * eyeplane * 2), gfxView.UpVector, gfxView.FieldWidth, gfxView.FieldHeight)
                    ' Ends with the target at the original target plus eyeplane times the offset,
                    ' mirroring the left eye.
                    Dim bmR = gfxView.GetSnapshot(oRect)
                    If keepLR Then bmR.Save(filename & "-R.png")

                    If Not keepLR Then
                        ' Nacteni barev
                        Dim colorsR As List(Of Byte) = ImageTools.ImageTools.ReadColor(bmL, 0)
                        Dim colorsG As List(Of Byte) = ImageTools.ImageTools.ReadColor(bmR, 1)
                        Dim colorsB As List(Of Byte) = ImageTools.ImageTools.ReadColor(bmR, 2)
                        ' nastaveni barev
                        Dim imgA As New Bitmap(bmL.Width, bmL.Height)
                        ImageTools.ImageTools.SetColor(imgA, colorsR, colorsG, colorsB)
                        ' Applies a value of 0.8 to each of the three channels of the merged
                        ' image.
                        ImageTools.ImageTools.Gamma(imgA, 0.8, 0.8, 0.8)    ' gamma = 1 bez efektu
                        ' ulozeni obrazu
                        imgA.Save(filename & "-ANA.png", Imaging.ImageFormat.Png)
                        imgA.Dispose()
                    End If
                    ' Both snapshots are disposed whether or not they were saved.
                    bmL.Dispose()
                    bmR.Dispose()

                    ' Removes the model space contents from the view and the view from the device
                    ' before the Using blocks dispose them.
                    gfxView.EraseAll()
                    gfxDevice.Erase(gfxView)
                End Using 'gfxModel

            End Using 'gfxDevice
        End Using 'gfxView

    End Sub

End Class
