' Stand-in for the CAD host's API: commands, the active document, the editor's prompts and
' geometry. A plain in-memory version written from the plug-in's callers; it draws nothing.

Namespace Autodesk.AutoCAD.Runtime

    Public Enum CommandFlags
        Modal
    End Enum

    Public Class CommandMethodAttribute
        Inherits Attribute

        Public ReadOnly Property GroupName As String
        Public ReadOnly Property GlobalName As String
        Public ReadOnly Property Flags As CommandFlags

        Public Sub New(groupName As String, globalName As String, flags As CommandFlags)
            Me.GroupName = groupName
            Me.GlobalName = globalName
            Me.Flags = flags
        End Sub
    End Class

    Public Class Exception
        Inherits System.Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection()
    End Class

    Public Class DocumentCollection
        ' Set by the host.
        Public Property MdiActiveDocument As Document
    End Class

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Editor

        ' Host: a document on the drawing whose editor reads input and writes output.
        Public Sub New(db As Database, input As TextReader, output As TextWriter)
            Database = db
            Editor = New Editor(db, input, output)
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.EditorInput

    ''' <summary>
    ''' OK and Cancel take 0 and 1 here, while the host's PromptStatus gives them other values, so
    ''' only comparisons by name hold for both.
    ''' </summary>
    Public Enum PromptStatus
        OK
        Cancel
    End Enum

    Public Class PromptEntityOptions
        Friend ReadOnly Message As String
        Friend RejectMessage As String
        Friend ReadOnly Allowed As New List(Of (Type As Type, ExactMatch As Boolean))

        Public Sub New(message As String)
            Me.Message = message
        End Sub

        Public Sub SetRejectMessage(message As String)
            RejectMessage = message
        End Sub

        ''' <summary>
        ''' The host's AddAllowedClass throws unless SetRejectMessage was called first; this stub
        ''' keeps no such order and accepts classes at any time.
        ''' </summary>
        Public Sub AddAllowedClass(type As Type, exactMatch As Boolean)
            Allowed.Add((type, exactMatch))
        End Sub
    End Class

    Public Class PromptEntityResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property ObjectId As ObjectId

        Friend Sub New(status As PromptStatus, id As ObjectId)
            Me.Status = status
            ObjectId = id
        End Sub
    End Class

    Public Class PromptPointResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As Point3d

        Friend Sub New(status As PromptStatus, value As Point3d)
            Me.Status = status
            Me.Value = value
        End Sub
    End Class

    ''' <summary>The command line: prompts on the output, answers read line by line from the input.</summary>
    Public Class Editor
        Private ReadOnly db As Database
        Private ReadOnly input As TextReader
        Private ReadOnly output As TextWriter

        Friend Sub New(db As Database, input As TextReader, output As TextWriter)
            Me.db = db
            Me.input = input
            Me.output = output
        End Sub

        Public Sub WriteMessage(text As String)
            output.Write(text)
        End Sub

        ''' <summary>Reads a handle until it names an entity of an allowed class; an empty answer cancels.</summary>
        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            ' The host lets the user pick on screen; here the answer is typed as a handle and
            ' looked up among all of the drawing's objects.
            Do
                output.Write(options.Message)
                Dim line = input.ReadLine()
                If String.IsNullOrWhiteSpace(line) Then Return New PromptEntityResult(PromptStatus.Cancel, ObjectId.Null)
                Dim handle = line.Trim().ToUpperInvariant()
                Dim picked = db.Objects.Find(Function(o) o.HandleText = handle)
                If picked IsNot Nothing AndAlso options.Allowed.Exists(
                    Function(a) If(a.ExactMatch, picked.GetType() Is a.Type, a.Type.IsInstanceOfType(picked))) Then
                    Return New PromptEntityResult(PromptStatus.OK, picked.ObjectId)
                End If
                output.WriteLine(options.RejectMessage)
            Loop
        End Function

        ''' <summary>Reads "x,y" or "x,y,z" until it is a point; an empty answer cancels.</summary>
        Public Function GetPoint(message As String) As PromptPointResult
            Do
                output.Write(message)
                Dim line = input.ReadLine()
                If String.IsNullOrWhiteSpace(line) Then Return New PromptPointResult(PromptStatus.Cancel, Nothing)
                Dim parts = line.Split(","c), c(2) As Double
                Dim ok = parts.Length = 2 OrElse parts.Length = 3
                For i = 0 To parts.Length - 1
                    ok = ok AndAlso Double.TryParse(parts(i), c(i))
                Next
                If ok Then Return New PromptPointResult(PromptStatus.OK, New Point3d(c(0), c(1), c(2)))
            Loop
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point3d
        ''' <summary>
        ''' The host's Point3d exposes X, Y and Z; these coordinates are private, so only ToString
        ''' and TransformBy read them.
        ''' </summary>
        Private ReadOnly x, y, z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.x = x
            Me.y = y
            Me.z = z
        End Sub

        ''' <summary>The matrix times (x, y, z, 1).</summary>
        Public Function TransformBy(m As Matrix3d) As Point3d
            Dim v = m.Values
            Return New Point3d(v(0) * x + v(1) * y + v(2) * z + v(3),
                               v(4) * x + v(5) * y + v(6) * z + v(7),
                               v(8) * x + v(9) * y + v(10) * z + v(11))
        End Function

        Public Overrides Function ToString() As String
            Return $"({x},{y},{z})"
        End Function
    End Structure

    ''' <summary>A 4x4 matrix, its 16 values row by row.</summary>
    Public Structure Matrix3d
        Friend ReadOnly Values As Double()

        ' Host: a matrix from its 16 values.
        Public Sub New(values As Double())
            Me.Values = values
        End Sub

        Public Shared ReadOnly Property Identity As New Matrix3d({1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1})

        ''' <summary>Gauss-Jordan elimination with partial pivoting.</summary>
        Public Function Inverse() As Matrix3d
            Dim a = CType(Values.Clone(), Double()), r = CType(Identity.Values.Clone(), Double())
            For col = 0 To 3
                Dim pivot = col
                For row = col + 1 To 3
                    If Math.Abs(a(row * 4 + col)) > Math.Abs(a(pivot * 4 + col)) Then pivot = row
                Next
                For j = 0 To 3
                    Dim t = a(col * 4 + j) : a(col * 4 + j) = a(pivot * 4 + j) : a(pivot * 4 + j) = t
                    t = r(col * 4 + j) : r(col * 4 + j) = r(pivot * 4 + j) : r(pivot * 4 + j) = t
                Next
                Dim d = a(col * 4 + col)
                For j = 0 To 3
                    a(col * 4 + j) /= d
                    r(col * 4 + j) /= d
                Next
                For row = 0 To 3
                    Dim f = a(row * 4 + col)
                    If row = col Then Continue For
                    For j = 0 To 3
                        a(row * 4 + j) -= f * a(col * 4 + j)
                        r(row * 4 + j) -= f * r(col * 4 + j)
                    Next
                Next
            Next
            Return New Matrix3d(r)
        End Function
    End Structure

End Namespace
