''' <summary>
''' One test per job of ReasonText.aspx (../shared/JOBS.md), then the rules those jobs rest on. Each
''' drives the served page and sets its own rows, so the tests of this one class run one at a time.
''' </summary>
Public Class ReasonTextPageTests
    ''' <summary>
    ''' The alert script the page is expected to emit when Add or Save is clicked with an empty box.
    ''' </summary>
    Const Alert As String = "alert('กรุณากรอก ข้อความ');"

    ''' <summary>
    ''' Reasons are value tuples of id, group id, text, Ordering and Deleted; both groups are
    ''' enabled, and the page comes back with group 1 open.
    ''' </summary>
    Private Shared Function OpenGroup(ByVal ParamArray reasons() As String) As PageClient
        PageClient.Reset("INSERT INTO ReasonTextGroup VALUES (1,'Void',1),(2,'Other',1)",
                         "INSERT INTO ReasonText VALUES " & String.Join(",", reasons))
        Dim page As New PageClient
        ' The first ImgSearch belongs to group 1.
        page.Click(page.Names("ImgSearch")(0))
        Return page
    End Function

    Private Shared Function ThreeReasons() As PageClient
        ' Orderings 1, 3 and 6 leave gaps, so the swap tests can tell exchanged values from
        ' renumbered ones.
        Return OpenGroup("(1,1,'reason one',1,0)", "(2,1,'reason two',3,0)", "(3,1,'reason three',6,0)")
    End Function

    <Fact>
    Public Sub ListsEnabledGroupsClosed()
        ' Group 3 has the enabled flag 0 and must not be listed; both shown groups start closed.
        PageClient.Reset("INSERT INTO ReasonTextGroup VALUES (1,'ยกเลิกบิล',1),(2,'Discount',1),(3,'Hidden group',0)")
        Dim page As New PageClient
        Assert.Equal({"menu_plus.gif", "menu_plus.gif"}, page.Images("ImgSearch"))
        Assert.Contains("ยกเลิกบิล", page.Html)
        Assert.Contains("Discount", page.Html)
        Assert.DoesNotContain("Hidden group", page.Html)
    End Sub

    <Fact>
    Public Sub OpensGroupWithReasonsInOrderAndClosesIt()
        ' Display follows Ordering, not id: 2, 5, 7 give one, two, three, and id 3 is dropped as
        ' deleted; the end rows get spacers instead of the outward arrows.
        Dim page = OpenGroup("(1,1,'reason three',7,0)", "(2,1,'reason one',2,0)", "(3,1,'reason gone',3,1)", "(4,1,'reason two',5,0)")
        Assert.Equal({"reason one", "reason two", "reason three"}, page.Reasons())
        Assert.Equal({"spacer.gif", "arrow_up_blue.gif", "arrow_up_blue.gif"}, page.Images("ImgUp"))
        Assert.Equal({"arrow_down_green.gif", "arrow_down_green.gif", "spacer.gif"}, page.Images("ImgDown"))
        Assert.Equal({"menu_minus.gif", "menu_plus.gif"}, page.Images("ImgSearch"))
        Assert.Single(page.Names("TxtReason"))

        page.Click(page.Names("ImgSearch")(0))
        Assert.Empty(page.Reasons())
        Assert.Empty(page.Names("TxtReason"))
        Assert.Equal({"menu_plus.gif", "menu_plus.gif"}, page.Images("ImgSearch"))

        ' Group 2 has no reasons, so only its box shows; the query proves opening and closing
        ' removed no row.
        page.Click(page.Names("ImgSearch")(1))
        Assert.Empty(page.Reasons())
        Assert.Single(page.Names("TxtReason"))
        Assert.Equal("1,2,3,4", PageClient.Query("SELECT GROUP_CONCAT(ReasonID ORDER BY ReasonID) FROM ReasonText"))
    End Sub

    <Fact>
    Public Sub LoneReasonGetsSpacersOnBothSides()
        ' The deleted row is no neighbour, so the lone shown row gets spacers on both sides.
        Dim page = OpenGroup("(1,1,'reason alone',4,0)", "(2,1,'reason gone',5,1)")
        Assert.Equal({"reason alone"}, page.Reasons())
        Assert.Equal({"spacer.gif"}, page.Images("ImgUp"))
        Assert.Equal({"spacer.gif"}, page.Images("ImgDown"))
    End Sub

    <Fact>
    Public Sub AddStoresReasonWithNextIdAndOrderingAndShowsItLast()
        ' New id 10 is one past the table's highest id, 9, though that row is in group 2; new
        ' Ordering 5 is one past group 1's highest, 4, held by a deleted row, ignoring group 2's
        ' 8.
        Dim page = OpenGroup("(1,1,'reason old',1,0)", "(2,1,'reason gone',4,1)", "(9,2,'reason elsewhere',8,0)")
        page.Click(page.Names("BtnAddReason").Single(), "ลูกค้า เปลี่ยนใจ")
        Assert.Equal({"reason old", "ลูกค้า เปลี่ยนใจ"}, page.Reasons())
        Assert.Equal("10,1,ลูกค้า เปลี่ยนใจ,5,0", PageClient.Query("SELECT * FROM ReasonText WHERE ReasonID=10"))
    End Sub

    <Fact>
    Public Sub EditPutsReasonInBoxAndSaveStoresIt()
        Dim page = ThreeReasons()
        ' Index 1 is the second shown row, reason two.
        page.Click(page.Names("LbntEdit")(1))
        Assert.Contains("value=""reason two""", page.Html)
        Assert.Contains("แก้ไขเหตุผล", page.Html)
        Assert.Single(page.Names("BtnEditReason"))
        Assert.Single(page.Names("BtnCancel"))
        Assert.Empty(page.Names("BtnAddReason"))

        page.Click(page.Names("BtnEditReason").Single(), "reason 2 changed")
        Assert.Equal({"reason one", "reason 2 changed", "reason three"}, page.Reasons())
        Assert.Single(page.Names("BtnAddReason"))
        Assert.Empty(page.Names("BtnEditReason"))
        Assert.Contains("Add Reason", page.Html)
        Assert.Equal("reason 2 changed", PageClient.Query("SELECT ReasonText FROM ReasonText WHERE ReasonID=2"))
    End Sub

    <Fact>
    Public Sub SaveStoresTheReasonEditedInItsOwnGroup()
        ' LbntEdit 0 is in group 1 and LbntEdit 1 in group 2; saving from group 1 must change only
        ' the row edited there, so each group keeps its own edited row.
        Dim page = OpenGroup("(1,1,'reason one',1,0)", "(2,2,'reason two',1,0)")
        page.Click(page.Names("ImgSearch")(1))
        page.Click(page.Names("LbntEdit")(0))
        page.Click(page.Names("LbntEdit")(1))
        page.Click(page.Names("BtnEditReason")(0), "reason 1 changed")
        Assert.Equal("1,reason 1 changed;2,reason two", PageClient.Query("SELECT ReasonID,ReasonText FROM ReasonText"))
    End Sub

    <Fact>
    Public Sub CancelEmptiesBoxAndReturnsToAddMode()
        Dim page = ThreeReasons()
        page.Click(page.Names("LbntEdit")(0))
        ' The text posted with Cancel is dropped: the box has no value and row 1 keeps its text.
        page.Click(page.Names("BtnCancel").Single(), "reason not saved")
        Assert.DoesNotContain("value=""", Regex.Match(page.Html, "<input[^>]*TxtReason[^>]*>").Value)
        Assert.Single(page.Names("BtnAddReason"))
        Assert.Empty(page.Names("BtnCancel"))
        Assert.Contains("Add Reason", page.Html)
        Assert.Equal("reason one", PageClient.Query("SELECT ReasonText FROM ReasonText WHERE ReasonID=1"))
    End Sub

    <Fact>
    Public Sub DeleteHidesReasonAndMarksItDeleted()
        Dim page = OpenGroup("(1,1,'reason one',1,0)", "(2,1,'reason two',2,0)")
        ' Index 0 is used twice because the list shrinks after each delete; both rows stay in the
        ' table with Deleted set to 1.
        page.Click(page.Names("LbntDeleted")(0))
        Assert.Equal({"reason two"}, page.Reasons())
        page.Click(page.Names("LbntDeleted")(0))
        Assert.Empty(page.Reasons())
        Assert.Equal("1,1;2,1", PageClient.Query("SELECT ReasonID,Deleted FROM ReasonText"))
    End Sub

    <Fact>
    Public Sub UpSwapsOrderingWithRowAbove()
        Dim page = ThreeReasons()
        ' Reason three's Ordering 6 is exchanged with reason two's 3.
        page.Click(page.Names("ImgUp")(2))
        Assert.Equal({"reason one", "reason three", "reason two"}, page.Reasons())
        Assert.Equal("1,1;2,6;3,3", PageClient.Query("SELECT ReasonID,Ordering FROM ReasonText"))
    End Sub

    <Fact>
    Public Sub DownSwapsOrderingWithRowBelow()
        Dim page = ThreeReasons()
        ' Orderings 1 and 3 of reasons one and two are exchanged.
        page.Click(page.Names("ImgDown")(0))
        Assert.Equal({"reason two", "reason one", "reason three"}, page.Reasons())
        Assert.Equal("1,3;2,1;3,6", PageClient.Query("SELECT ReasonID,Ordering FROM ReasonText"))
    End Sub

    <Fact>
    Public Sub EmptyBoxOnAddAndOnSaveGivesAlertAndStoresNothing()
        Dim page = ThreeReasons()
        page.Click(page.Names("BtnAddReason").Single(), "")
        Assert.Contains(Alert, page.Html)
        page.Click(page.Names("LbntEdit")(0))
        page.Click(page.Names("BtnEditReason").Single(), "")
        Assert.Contains(Alert, page.Html)
        Assert.Equal("1,reason one;2,reason two;3,reason three", PageClient.Query("SELECT ReasonID,ReasonText FROM ReasonText"))
    End Sub

    <Fact>
    Public Sub UpOnTopRowAndDownOnBottomRowShowErrorAndChangeNothing()
        Dim page = ThreeReasons()
        ' The top row's spacer still posts back and LblErr must get text; a fresh ThreeReasons
        ' resets the rows before the bottom row's down click, and orderings 1, 3, 6 stay.
        page.Click(page.Names("ImgUp")(0))
        Assert.Matches("<span id=""LblErr""[^>]*>[^<]+", page.Html)
        page = ThreeReasons()
        page.Click(page.Names("ImgDown")(2))
        Assert.Matches("<span id=""LblErr""[^>]*>[^<]+", page.Html)
        Assert.Equal("1,1;2,3;3,6", PageClient.Query("SELECT ReasonID,Ordering FROM ReasonText"))
    End Sub
End Class
