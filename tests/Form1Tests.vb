' The program's jobs through Form1, with the SQL Server stand-in of stubs/SqlServer running.
Public Class Form1Tests

    ''' <summary>
    ''' Gives the texts of one level of nodes in order, so each child level is checked with its own
    ''' call.
    ''' </summary>
    Private Shared Function Texts(ByVal nodes As TreeNodeCollection) As String()
        Return nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray()
    End Function

    ' Runs the action, closing each message box that it shows; returns the boxes' texts.
    Private Shared Function MessageBoxes(ByVal action As Action) As List(Of String)
        Dim shown As New List(Of String)
        ' The Windows Forms timer ticks through the message loop, which a shown message box keeps
        ' running, so the handler can close each box while action is still waiting on it.
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick,
                Sub()
                    For Each box As Form In Application.OpenForms
                        ' Only forms whose type has a private instance field msgbox_text count as
                        ' message boxes, so the form under test is never closed here.
                        Dim text As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                        If text IsNot Nothing Then
                            shown.Add(text.GetValue(box))
                            box.Close()
                            ' At most one box is recorded and closed per tick; the next box, if
                            ' any, is taken on a later tick.
                            Exit For
                        End If
                    Next
                End Sub
            timer.Start()
            action()
        End Using
        Return shown
    End Function

    <Fact>
    Public Sub MainOpensTheWindow()
        Dim title As String = Nothing
        Using timer As New Timer With {.Interval = 50}
            ' Form1.Main returns only when its window closes, so the title is read and the window
            ' closed from this tick.
            AddHandler timer.Tick, Sub()
                                       title = Application.OpenForms(0).Text
                                       Application.OpenForms(0).Close()
                                   End Sub
            timer.Start()
            Form1.Main()
        End Using
        Assert.Equal("Employees Tree", title)
    End Sub

    <Fact>
    Public Sub LoadFillsTheTreeOnce()
        Using form As New Form1
            form.Show()
            Dim tree As TreeView = form.Controls("dataTree")
            CType(form.Controls("ButtonLoad"), Button).PerformClick()
            ' The second click must add nothing: the tree still holds three employee nodes, not
            ' six.
            CType(form.Controls("ButtonLoad"), Button).PerformClick()
            Assert.Equal({"Ms. Varga, Ilona   [1]", "Mr. Osei, Kwame   [2]", "Dr. Lindqvist, Maja   [3]"}, Texts(tree.Nodes))
            Dim first As TreeNode = tree.Nodes(0)
            Assert.Equal({"Ilona came from a small bakery & café chain, where she ran the books, and now leads the no ...",
                          "Personal Data", "Job Data"}, Texts(first.Nodes))
            ' The expected dates use the same format string on the test machine's culture, so day
            ' and month names match whatever that culture is.
            Assert.Equal({"BirthDate:  " & New DateTime(1968, 12, 8).ToString("ddd - MMM dd, yyyy"), "City:  Leeds"}, Texts(first.Nodes(1).Nodes))
            Assert.Equal({"HireDate:  " & New DateTime(1994, 3, 14).ToString("ddd - MMM dd, yyyy"), "Title:  Sales Manager"}, Texts(first.Nodes(2).Nodes))
            Assert.Equal("Kwame works from home. ...", tree.Nodes(1).Nodes(0).Text)
            ' Kwame's second child node holds a single entry, where Ilona's holds two.
            Assert.Equal(1, tree.Nodes(1).Nodes(1).Nodes.Count)
        End Using
    End Sub

    <Fact>
    Public Sub LoadInGenericModeShowsEveryElement()
        Using form As New Form1
            form.Show()
            Dim tree As TreeView = form.Controls("dataTree")
            CType(form.Controls("UseGenericMode"), CheckBox).Checked = True
            CType(form.Controls("ButtonLoad"), Button).PerformClick()
            Dim last As TreeNode = tree.Nodes(2)
            ' In generic mode a node's text is the element's tag, its attributes in single quotes
            ' and its own text, and dates keep their raw XML form instead of the formatted one.
            Assert.Equal("<Employee ID='3' Name='Dr. Lindqvist, Maja' ></Employee>", last.Text)
            Assert.Equal({"<Notes >Maja buys <tea> and coffee for the shops.</Notes>", "<PersonalData ></PersonalData>", "<JobData ></JobData>"}, Texts(last.Nodes))
            Assert.Equal({"<BirthDate >1972-02-29T00:00:00</BirthDate>", "<City >York</City>"}, Texts(last.Nodes(1).Nodes))
            Assert.Equal({"<HireDate >1998-11-30T00:00:00</HireDate>", "<Title >Buyer</Title>"}, Texts(last.Nodes(2).Nodes))
        End Using
    End Sub

    <Fact>
    Public Sub FromBlobShowsEachTextPartThenClosed()
        Using form As New Form1
            form.Show()
            Dim shown As List(Of String) = MessageBoxes(Sub() CType(form.Controls("ButtonBlob"), Button).PerformClick())
            ' Text split around inline elements gives one box per piece, and a last Closed... box
            ' follows the final note.
            Assert.Equal({"Speaks ", "French", " and Dutch.", "Joined in ", "spring", ".", "Leads the & team.", "Closed..."}, shown)
        End Using
    End Sub

    <Fact>
    Public Sub NotesThatAreNotWellFormedStopAtTheFault()
        Using form As New Form1
            ' The second p is never closed, so reading fails at the end of the fragment.
            Dim notes As XmlReader = XmlReader.Create(New StringReader("<p>One <b>two</b></p><p>Three"),
                                                      New XmlReaderSettings With {.ConformanceLevel = ConformanceLevel.Fragment})
            ' The text read before the fault is still shown, then Closed..., and no error escapes
            ' ProcessNotes, or the assertion would not be reached.
            Assert.Equal({"One ", "two", "Three", "Closed..."}, MessageBoxes(Sub() form.ProcessNotes(notes)))
        End Using
    End Sub

End Class
