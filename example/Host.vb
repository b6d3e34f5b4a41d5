''' <summary>
''' The host's part: one in-memory drawing, the plug-in's commands found by their CommandMethod,
''' and the host's own commands that draw what the plug-in works on.
''' </summary>
Public Module Host

    Public Sub Main()
        Run(Console.In, Console.Out)
    End Sub

    ''' <summary>Reads commands from input until its end, writing to output.</summary>
    Public Sub Run(input As TextReader, output As TextWriter)
        Dim db As New Database()
        HostApplicationServices.WorkingDatabase = db
        Application.DocumentManager.MdiActiveDocument = New Document(db, input, output)
        Dim commands = GetType(ScheduleLabs.ACANet_ScheduleTable).Assembly.GetTypes().
            SelectMany(Function(t) t.GetMethods()).
            Where(Function(m) m.GetCustomAttribute(Of CommandMethodAttribute)() IsNot Nothing).
            ToDictionary(Function(m) m.GetCustomAttribute(Of CommandMethodAttribute)().GlobalName, StringComparer.OrdinalIgnoreCase)
        Dim instances As New Dictionary(Of Type, Object)

        Do
            output.Write("Command: ")
            Dim line = input.ReadLine()
            If line Is Nothing Then Exit Do
            Dim words = line.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
            Dim name = If(words.Length = 0, "", words(0).ToUpperInvariant())
            Dim command As MethodInfo = Nothing
            Try
                If commands.TryGetValue(name, command) Then
                    ' One instance of each command class for the drawing.
                    If Not instances.ContainsKey(command.DeclaringType) Then
                        instances(command.DeclaringType) = Activator.CreateInstance(command.DeclaringType)
                    End If
                    command.Invoke(instances(command.DeclaringType), Nothing)
                ElseIf name = "PROPSETDEF" Then
                    Dim definition As New PropertySetDefinition()
                    definition.Definitions.AddRange(words.Skip(2))
                    Call New DictionaryPropertySetDefinitions(db).AddNewRecord(words(1), definition)
                ElseIf name = "DOOR" OrElse name = "TAG" Then
                    Dim c = words(1).Split(","c).Select(Function(s) Double.Parse(s)).ToArray()
                    Dim entity As Entity
                    If name = "TAG" Then
                        entity = New MultiViewBlockReference() With {.Location = New Point3d(c(0), c(1), c(2))}
                    Else
                        ' Turned by the angle in degrees about Z, then moved to the point.
                        Dim turns = If(words.Length > 2, Double.Parse(words(2)), 0) / 180
                        Dim cos = Double.CosPi(turns), sin = Double.SinPi(turns)
                        entity = New Door() With {.Ecs = New Matrix3d({cos, -sin, 0, c(0), sin, cos, 0, c(1), 0, 0, 1, c(2), 0, 0, 0, 1})}
                    End If
                    output.WriteLine(db.Objects.OfType(Of BlockTableRecord)().First().AppendEntity(entity))
                ElseIf name = "LIST" Then
                    For Each obj In db.Objects
                        output.WriteLine(obj.ObjectId.ToString() & " " & obj.ObjectId.ObjectClass.Name)
                        If TypeOf obj Is BlockTableRecord Then ListValue(output, "Entities", obj, "  ")
                        ListProperties(output, obj, "  ")
                    Next
                Else
                    output.WriteLine("Unknown command")
                End If
            Catch ex As System.Exception
                ' As the CAD host does, an error that a command leaves unhandled is reported, and the session goes on.
                output.WriteLine("Error: " & If(ex.InnerException, ex).Message)
            End Try
        Loop
    End Sub

    ''' <summary>Writes the public properties of an object, nested objects and lists indented.</summary>
    Private Sub ListProperties(output As TextWriter, obj As Object, indent As String)
        For Each p In obj.GetType().GetProperties()
            ' An object's own ObjectId is the handle in its heading; a geo's matrix is not shown.
            If p.DeclaringType Is GetType(DBObject) OrElse p.GetIndexParameters().Length > 0 OrElse p.PropertyType Is GetType(Matrix3d) Then Continue For
            ListValue(output, p.Name, p.GetValue(obj), indent)
        Next
    End Sub

    Private Sub ListValue(output As TextWriter, name As String, value As Object, indent As String)
        If TypeOf value Is IEnumerable AndAlso TypeOf value IsNot String Then
            output.WriteLine(indent & name & ":")
            Dim i = 0
            For Each item In DirectCast(value, IEnumerable)
                ListValue(output, i.ToString(), item, indent & "  ")
                i += 1
            Next
        ElseIf value IsNot Nothing AndAlso value.GetType().IsClass AndAlso value.GetType().Namespace.StartsWith("Autodesk") Then
            output.WriteLine(indent & name & ": " & value.GetType().Name)
            ListProperties(output, value, indent & "  ")
        Else
            output.WriteLine(indent & name & " = " & Convert.ToString(value))
        End If
    End Sub

End Module
