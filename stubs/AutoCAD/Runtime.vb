' Stand-in for the CAD host: what an add-in needs to be loaded and to offer commands.
Namespace Autodesk.AutoCAD.Runtime

    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    Public Enum CommandFlags
        Session
    End Enum

    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Public ReadOnly GlobalName, LocalizedName As String

        ''' <summary>
        ''' groupName and flags are dropped; AutoCAD's attribute keeps both as GroupName and Flags.
        ''' </summary>
        Public Sub New(groupName As String, globalName As String, localizedName As String, flags As CommandFlags)
            Me.GlobalName = globalName
            Me.LocalizedName = localizedName
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class Document
        Public ReadOnly Editor As EditorInput.Editor
        Public ReadOnly Database As DatabaseServices.Database
        Public ReadOnly GraphicsManager As GraphicsSystem.Manager

        ''' <summary>Opens a drawing: a text file with a VIEW line and LINE lines; other lines are notes.</summary>
        Friend Sub New(drawing As String)
            Dim view As New DatabaseServices.ViewTableRecord
            Database = New DatabaseServices.Database
            For Each line As String In IO.File.ReadAllLines(drawing)
                Dim f As String() = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                Dim n As Double() = Array.ConvertAll(f.Skip(1).ToArray(), Function(s) Val(s))
                Select Case f.FirstOrDefault()
                    Case "VIEW"
                        view.Target = New Geometry.Point3d(n(0), n(1), n(2))
                        view.ViewDirection = New Geometry.Vector3d(n(3), n(4), n(5))
                        view.UpVector = New Geometry.Vector3d(n(6), n(7), n(8))
                        view.Width = n(9)
                        view.Height = n(10)
                    Case "LINE"
                        Database.ModelSpace.Lines.Add({New Geometry.Point3d(n(0), n(1), n(2)), New Geometry.Point3d(n(3), n(4), n(5))})
                End Select
            Next
            Editor = New EditorInput.Editor(view)
            GraphicsManager = New GraphicsSystem.Manager(view)
        End Sub
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    Public NotInheritable Class Application
        Public Shared ReadOnly DocumentManager As New DocumentCollection
        Friend Shared ReadOnly Variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Shared Function GetSystemVariable(name As String) As Object
            Return Variables(name)
        End Function

        Public Shared Sub SetSystemVariable(name As String, value As Object)
            ' Stores any name and value unchecked; AutoCAD refuses read-only variables such as
            ' DWGNAME and values of the wrong type.
            Variables(name) = value
        End Sub
    End Class

End Namespace
