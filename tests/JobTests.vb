''' <summary>
''' Each job as a user runs it at the example host, then the drawing it leaves. One class, so that
''' the tests, which share the host's active drawing, run one after another.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' At the host this defines ACADoorObjects with its three property names in order, so they sit
    ''' at positions 0, 1 and 2, the PropertyIds asserted below.
    ''' </summary>
    Private Const DoorProperties = "PROPSETDEF ACADoorObjects ACAWidth ACAHeight ACAManualProp"

    ''' <summary>Runs the lines at the host on a new drawing and returns what it printed.</summary>
    Private Shared Function Run(ParamArray lines As String()) As String
        Dim output As New StringWriter()
        ' Each string becomes one input line, and the host's loop stops when the reader runs out;
        ' Host.Run starts a new Database and makes it the working one.
        Host.Run(New StringReader(String.Join(vbLf, lines)), output)
        Return output.ToString()
    End Function

    Private Shared Function Drawn(Of T)() As IEnumerable(Of T)
        ' Reads whatever drawing the last Run left as the working database, so it means something
        ' only right after Run in the same test.
        Return HostApplicationServices.WorkingDatabase.Objects.OfType(Of T)()
    End Function

    <Fact>
    Public Sub StyleCommandRegistersTheDoorStyleOnce()
        ' The second run of the command meets the style the first run made, so it reports the
        ' clash, and the Single below shows that no second style was added.
        Dim output = Run(DoorProperties, "AcaCreateScheduleTableStyle", "AcaCreateScheduleTableStyle")

        Assert.Contains("schedule table style ACAScheduleTableStyle is successfully created.", output)
        Assert.Contains("error - the schedule table style with the given name already exists: ACAScheduleTableStyle", output)
        Dim definitionId = Drawn(Of PropertySetDefinition)().Single().ObjectId
        Dim style = Drawn(Of ScheduleTableStyle)().Single()
        Assert.Equal("Schedule Table Style defined by ACA.NET", style.Description)
        Assert.Equal("ACA Schedule Table", style.Title)
        Assert.Equal(6, style.TitleFormat.Height) ' twice the standard 3
        Assert.Equal(AttachmentPoint.MiddleCenter, style.DefaultCellFormat.Alignment)
        Assert.Equal({"AecDbDoor"}, style.AppliesToFilter.Cast(Of String)().ToArray())
        Dim columns = style.Columns.Cast(Of ScheduleTableStyleColumn)().ToArray()
        Assert.Equal({"ACAWidth", "ACAHeight", "ACAManualProp"}, columns.Select(Function(c) c.Heading).ToArray())
        Assert.Equal({0, 1, 2}, columns.Select(Function(c) c.PropertyId).ToArray())
        Assert.All(columns, Sub(c)
                                Assert.Equal(definitionId, c.PropertySetDefinitionId)
                                Assert.Equal(ScheduleTableStyleColumnType.PropertyValue, c.ColumnType)
                            End Sub)
        Dim table = Assert.Single(style.Tree.Root.Children)
        Assert.Equal("ACA Table", table.Name)
        Assert.Equal({"Dimension", "Make"}, table.Children.Select(Function(n) n.Name).ToArray())
        ' The first two columns, width and height, go under Dimension, and the third,
        ' ACAManualProp, goes under Make.
        Assert.Equal(columns.Take(2), table.Children(0).Children)
        Assert.Equal(columns.Skip(2), table.Children(1).Children)
        Dim sorting = Assert.Single(style.Sortings)
        Assert.Equal(definitionId, sorting.PropertySetDefinitionId)
        Assert.Equal(0, sorting.PropertyId)
        Assert.Equal(SortOrder.Descending, sorting.SortOrder)
    End Sub

    <Fact>
    Public Sub StyleCommandNeedsThePropertySetDefinition()
        Dim output = Run("AcaCreateScheduleTableStyle")

        Assert.Contains("cannot find property set definition: ACADoorObjects", output)
        Assert.Contains("error - cannot create the columns of the schedule table style: ACAScheduleTableStyle", output)
        ' The command itself reports the missing definition; an exception reaching the host would
        ' print a line starting with Error:.
        Assert.DoesNotContain("Error:", output)
        Assert.Empty(Drawn(Of ScheduleTableStyle)())
    End Sub

    <Fact>
    Public Sub TableCommandListsTheDoorsOfModelSpace()
        Dim output = Run(DoorProperties, "DOOR 0,0,0", "DOOR 500,0,0 90", "TAG 100,100,0",
                         "AcaCreateScheduleTableStyle", "AcaCreateScheduleTable")

        Assert.Contains("Name = AecDbMultiViewBlockReference", output)
        Assert.Contains("Name = AecDbScheduleTable", output)
        Assert.Contains("schedule table is successfully created.", output)
        Dim table = Drawn(Of ScheduleTable)().Single()
        Assert.Equal(Drawn(Of ScheduleTableStyle)().Single().ObjectId, table.StyleId)
        ' Only the two doors are selected; the tag at 100,100,0 is a MultiViewBlockReference and
        ' not a Door, so it is left out.
        Assert.Equal(Drawn(Of Door)().Select(Function(d) d.ObjectId), table.Selection)
        Assert.Equal("(0,0,0)", table.Location.ToString())
        Assert.Equal(10, table.Scale)
        Assert.True(table.AutomaticUpdate)
    End Sub

    <Fact>
    Public Sub TableCommandWithoutTheStyleLeavesTheStyleNull()
        Dim output = Run("DOOR 0,0,0", "AcaCreateScheduleTable")

        Assert.Contains("cannot find a schedule table style: ACAScheduleTableStyle", output)
        ' ObjectId equality compares the object referenced, and both sides here refer to none.
        Assert.Equal(ObjectId.Null, Drawn(Of ScheduleTable)().Single().StyleId)
    End Sub

    ' The block table and model space take handles 1 and 2, so the door is 3 and the tag 4.
    <Fact>
    Public Sub AnchorCommandPlacesTheTagInTheGeosFrame()
        Dim output = Run("DOOR 100,0,0 90", "TAG 0,0,0", "AcaAddAnchorExtendedTagToEnt", "3", "3", "4", "110,5,0")

        ' The second 3 names the door where a tag is asked, so the reject message follows that
        ' prompt on the same line, and the prompt repeats until 4, the tag, is given.
        Assert.Contains("Select a tag Not a tag", output)
        Dim door = Drawn(Of Door)().Single()
        Dim tag = Drawn(Of MultiViewBlockReference)().Single()
        ' The picked point 110,5,0 less the door's origin 100,0,0 is (10,5,0); undoing the door's
        ' 90 degree turn about Z maps that to (5,-10,0).
        Assert.Equal("(5,-10,0)", tag.Location.ToString())
        Dim anchor = Assert.IsType(Of AnchorExtendedTagToEntity)(tag.Anchor)
        Assert.Equal(door.ObjectId, anchor.ReferencedEntityId)
        Assert.False(anchor.ForceHorizontal)
    End Sub

    <Fact>
    Public Sub AnchorCommandCancelledLeavesTheTag()
        ' The empty answer at the point prompt cancels GetPoint, so the tag is neither moved nor
        ' anchored.
        Dim output = Run("DOOR 100,0,0", "TAG 0,0,0", "AcaAddAnchorExtendedTagToEnt", "3", "4", "")

        Assert.Contains("failed to pick a location of the tag", output)
        Dim tag = Drawn(Of MultiViewBlockReference)().Single()
        Assert.Equal("(0,0,0)", tag.Location.ToString())
        Assert.Null(tag.Anchor)
    End Sub

End Class
