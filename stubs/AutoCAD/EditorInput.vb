' Stand-in for the CAD host: the command line. Prompts go to standard output and answers are
' read from standard input, one a line.
Imports System.Globalization

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        Cancel
        None
        OK
    End Enum

    Public Class PromptNumericalOptions
        Public ReadOnly Message As String
        Public AllowNone As Boolean, AllowZero As Boolean = True, AllowNegative As Boolean = True

        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptDoubleOptions
        Inherits PromptNumericalOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptDistanceOptions
        Inherits PromptDoubleOptions
        Public UseDashedLine As Boolean

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptIntegerOptions
        Inherits PromptNumericalOptions

        ''' <summary>
        ''' Has no LowerLimit or UpperLimit, unlike AutoCAD's PromptIntegerOptions, so only the zero
        ''' and sign rules limit an answer.
        ''' </summary>
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptKeywordOptions
        Public ReadOnly Message As String
        Public AllowNone As Boolean
        Public ReadOnly Keywords As New List(Of String)

        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptResult
        Public Status As PromptStatus
        Public StringResult As String
    End Class

    Public Class PromptDoubleResult
        Inherits PromptResult
        Public Value As Double
    End Class

    Public Class PromptIntegerResult
        Inherits PromptResult
        Public Value As Integer
    End Class

    Public Class Editor
        Private ReadOnly view As DatabaseServices.ViewTableRecord

        Friend Sub New(view As DatabaseServices.ViewTableRecord)
            Me.view = view
        End Sub

        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub

        Public Function GetCurrentView() As DatabaseServices.ViewTableRecord
            Return view
        End Function

        Public Function GetDouble(options As PromptDoubleOptions) As PromptDoubleResult
            Dim value As Double
            Dim status As PromptStatus = Ask(options.Message, options.AllowNone,
                Function(s) Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, value) AndAlso Accepts(options, value))
            Return New PromptDoubleResult With {.Status = status, .Value = value}
        End Function

        Public Function GetDistance(options As PromptDistanceOptions) As PromptDoubleResult
            ' Accepts only a typed number, like GetDouble; AutoCAD's GetDistance also takes two
            ' picked points, and UseDashedLine has no effect here.
            Return GetDouble(options)
        End Function

        Public Function GetInteger(options As PromptIntegerOptions) As PromptIntegerResult
            Dim value As Integer
            Dim status As PromptStatus = Ask(options.Message, options.AllowNone,
                Function(s) Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, value) AndAlso Accepts(options, value))
            Return New PromptIntegerResult With {.Status = status, .Value = value}
        End Function

        ''' <summary>Takes a keyword's full name or its capital letters, in any case.</summary>
        Public Function GetKeywords(options As PromptKeywordOptions) As PromptResult
            Dim keyword As String = Nothing
            Dim status As PromptStatus = Ask(options.Message, options.AllowNone,
                Function(s)
                    keyword = options.Keywords.Find(Function(k) String.Equals(s, k, StringComparison.OrdinalIgnoreCase) OrElse
                        String.Equals(s, New String(k.Where(AddressOf Char.IsUpper).ToArray()), StringComparison.OrdinalIgnoreCase))
                    Return keyword IsNot Nothing
                End Function)
            Return New PromptResult With {.Status = status, .StringResult = keyword}
        End Function

        Private Function Accepts(options As PromptNumericalOptions, value As Double) As Boolean
            Return (value <> 0 OrElse options.AllowZero) AndAlso (value >= 0 OrElse options.AllowNegative)
        End Function

        ''' <summary>
        ''' Writes the prompt and reads answers until one is taken: Esc alone or the end of input
        ''' cancels, an empty line gives None where allowed, and a refused answer is asked again.
        ''' </summary>
        Private Function Ask(message As String, allowNone As Boolean, take As Func(Of String, Boolean)) As PromptStatus
            Do
                WriteMessage(message)
                Dim answer As String = Console.ReadLine()
                If answer Is Nothing OrElse answer = ChrW(27) Then Return PromptStatus.Cancel
                answer = answer.Trim()
                If answer = "" Then
                    If allowNone Then Return PromptStatus.None
                ElseIf take(answer) Then
                    Return PromptStatus.OK
                Else
                    WriteMessage(vbNewLine & "Invalid input: " & answer)
                End If
            Loop
        End Function
    End Class

End Namespace
