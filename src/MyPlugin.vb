' Hooks into plugin loading. Initialize prints a two-line banner to the active document's command
' line; Terminate has no work to do.
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsSystem
Imports System.Drawing.Imaging

Public Class MyPlugin
    Implements Autodesk.AutoCAD.Runtime.IExtensionApplication

    ''' <summary>
    ''' The banner goes to the open document's editor; with no document open, there is none.
    ''' </summary>
    Public Sub Initialize() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Initialize
        ' pri spusteni
        If Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument Is Nothing Then Return
        Dim ed As Editor = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor

        ' Both banner lines are printed each time the plugin loads while a document is open.
        ed.WriteMessage(vbNewLine & "ANAGLYPH command loaded. (C)2012, CAD Studio - www.ralderio.example")
        ed.WriteMessage(vbNewLine & "_______ CAD, PLM, GIS/FM custom application development _______ ")
    End Sub

    Public Sub Terminate() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Terminate
    End Sub

End Class
