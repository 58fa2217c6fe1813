Imports System.Data.SqlClient
Imports System.Xml
Imports System.Text

Public Class Form1

    ''' <summary>
    ''' Maps an XML depth to the TreeNode most recently added at that depth. An element at depth
    ''' d is added under the entry at d - 1. Nothing is ever stored at -1, so depth-0 elements
    ''' always become root nodes.
    ''' </summary>
    Dim m_ParentNodes As Hashtable

    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(New Form1())
    End Sub

    Public Sub New()
        MyBase.New()

        '
        'Required for WinForms Windows Form Designer support
        '
        InitializeComponent()

        m_ParentNodes = New Hashtable
    End Sub

    Private Sub ButtonLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonLoad.Click
        FillTree()
    End Sub

    '***************************************************************
    '*    FillTree
    '***************************************************************
    Public Sub FillTree()

        Dim sQuery As New StringBuilder("")

        '*
        '*  Prepare Query for XML data
        '*
        sQuery.Append("SELECT 1 As Tag, NULL AS Parent, employeeid AS [Employee!1!ID],")
        ' In FOR XML EXPLICIT, a column alias of the form Element!Tag!Attribute[!element] maps
        ' the column to an attribute or a child element of the element with that Tag.
        sQuery.Append("titleofcourtesy + ' ' + lastname + ', ' + firstname AS [Employee!1!Name],")
        sQuery.Append("NULL AS [PersonalData!2!BirthDate!element], NULL AS [PersonalData!2!City!element],")
        sQuery.Append("NULL AS [JobData!3!HireDate!element], NULL AS [JobData!3!Title!element],")
        sQuery.Append("notes AS [Employee!1!Notes!element] FROM Employees ")
        ' Tag 2 and 3 rows name Parent 1, so they nest under the most recent Tag 1 row. Each
        ' employee's Tag 1 row must therefore come before its Tag 2 and 3 rows.
        sQuery.Append("UNION ALL ")
        sQuery.Append("SELECT 2, 1, employeeid, titleofcourtesy + ' ' + lastname + ', ' + firstname,")
        sQuery.Append("birthdate,city,hiredate,title,notes FROM Employees ")
        sQuery.Append("UNION ALL ")
        sQuery.Append("SELECT 3, 1, employeeid, titleofcourtesy + ' ' + lastname + ', ' + firstname,")
        sQuery.Append("birthdate,city,hiredate,title,notes FROM Employees ")
        ' Sorting by the ID keeps each employee's three rows together, and by Tag puts the Tag 1
        ' row first.
        sQuery.Append("ORDER BY [Employee!1!ID], Tag FOR XML EXPLICIT")

        '*
        '*  Create Transact sql command with Xml reader to fetch data from northwind database
        '* 
        Dim scn As String = ConfigurationManager.ConnectionStrings("northwind").ConnectionString
        Dim sqry As String = sQuery.ToString
        Dim cn As New SqlConnection(scn)

        Dim cmd As New SqlCommand(sqry, cn)

        cn.Open()
        Try
            Dim reader As XmlReader = cmd.ExecuteXmlReader()

            ' The reader streams from the open connection, so it must be fully consumed before the
            ' reader and connection are closed.
            ProcessXmlData(reader, UseGenericMode.Checked)

            reader.Close()
        Finally
            cn.Close()
        End Try

    End Sub 'FillTree

    '***************************************************************
    '*    ProcessXmlData
    '***************************************************************
    Public Sub ProcessXmlData(ByVal reader As XmlReader, ByVal bUseGenericMode As Boolean)

        dataTree.Nodes.Clear()
        dataTree.BeginUpdate()

        '
        '   - Read all nodes in xml tree
        '   - node level is the key of the parent node table
        '   - an element that ReadString stopped on is handled without reading past it
        '
        Dim level As Integer
        While (reader.NodeType = XmlNodeType.Element AndAlso reader.Depth > level) OrElse reader.Read()
            If reader.NodeType = XmlNodeType.Element Then

                '*
                '*    Node level
                '*
                level = reader.Depth

                '*
                '*    Detect parent node if any at level above
                '*
                Dim parentlevel As Integer = level - 1
                Dim sMessage As String = ""

                '*
                '*  Parent exists - add to DataTree
                '*
                If (m_ParentNodes.ContainsKey(parentlevel)) Then

                    '*
                    '*  Show node information depending on its content
                    '*      a) generic mode: show node name and text plus attribute list
                    '*      b) show field name and value in child nodes
                    '*
                    Dim parentnode As TreeNode = CType(m_ParentNodes(parentlevel), TreeNode)

                    sMessage = PrepareOtherDataDisplayText(reader, bUseGenericMode)
                    ' Overwrites the entry at this depth, so deeper elements attach to this
                    ' node until a sibling replaces it.
                    m_ParentNodes(level) = parentnode.Nodes.Add(sMessage)

                Else

                    '*
                    '*  Parent has not been added to the TreeView yet - add it (Employee ID and Name)
                    '*
                    sMessage = PrepareEmployeeDisplayText(reader, bUseGenericMode)
                    m_ParentNodes(level) = dataTree.Nodes.Add(sMessage)

                End If
            End If
        End While
        dataTree.EndUpdate()
    End Sub 'ProcessXmlData

    '***************************************************************
    '*    PrepareOtherDataDisplayText
    '*      Display Text for Child Nodes
    '*      a) child node should display field name and value : regular mode
    '*      b) child node should display node name and text, plus attribute list : generic mode
    '*
    '***************************************************************
    Public Function PrepareOtherDataDisplayText(ByVal reader As XmlReader, ByVal bUseGenericMode As Boolean) As String

        Dim Message As String = ""

        If bUseGenericMode = True Then

            '*
            '*  Show node name, its text and attribute pairs
            '*
            Dim attribList As String = GetAttributeList(reader)
            ' reader.Name is evaluated before ReadString, which moves the reader to the end
            ' tag, or to the start tag of the element's first child. The attribute list is
            ' built first because it has to be read while the reader is still on the element.
            Message = String.Format("<{0} {1}>{2}</{0}>", reader.Name, attribList, reader.ReadString())

        Else

            '*
            '*  Provide text for first level node
            '*
            If reader.Depth = 1 Then
                If reader.Name = "PersonalData" Then
                    Return "Personal Data"
                ElseIf reader.Name = "JobData" Then
                    Return "Job Data"

                ElseIf reader.Name = "Notes" Then
                    '*
                    '*  Show first 90 chars of notes field
                    '*
                    Dim sNotes As String = reader.ReadString()
                    ' Math.Min avoids a Substring exception on notes shorter than 90
                    ' characters. " ..." is always appended, so a 40-character note is shown
                    ' whole, followed by " ...".
                    Return (sNotes.Substring(0, Math.Min(90, sNotes.Length)) & " ...")

                End If
            End If

            '*
            '*  Provide text for second level nodes
            '*
            If reader.Depth = 2 Then
                If reader.Name = "BirthDate" Or reader.Name = "HireDate" Then
                    '*
                    '*  Format date
                    '*
                    Dim dDate As DateTime
                    ' The text is parsed with the current culture. The result is formatted
                    ' with that culture's day and month names.
                    dDate = Convert.ToDateTime(reader.ReadString())
                    Message = String.Format("{0}:  {1}", reader.Name, dDate.ToString("ddd - MMM dd, yyyy"))

                Else
                    '*
                    '*  Format text in regular mode
                    '*
                    Message = String.Format("{0}:  {1}", reader.Name, reader.ReadString())

                End If
            End If
        End If

        PrepareOtherDataDisplayText = Message
    End Function 'PrepareOtherDataDisplayText

    '***************************************************************
    '*    PrepareEmployeeDisplayText
    '*      Display Text for Parent Node
    '*      a) parent node should display EmployeeID [Employee Last,First Name] : regular mode
    '*      b) parent node should display node name and text, plus attribute list : generic mode
    '***************************************************************
    Public Function PrepareEmployeeDisplayText(ByVal reader As XmlReader, ByVal bUseGenericMode As Boolean) As String

        Dim Message As String = ""

        If bUseGenericMode = True Then
            '*
            '*  Show node name, its text and attribute pairs
            '*
            Dim attribList As String = GetAttributeList(reader)
            ' An element's Value is empty, so in generic mode a parent node shows only its
            ' attributes.
            Message = String.Format("<{0} {1}>{2}</{0}>", reader.Name, attribList, reader.Value)

        Else
            '*
            '*  Show first 2 attributes only - EmployeeId and Employee Full Name
            '*
            reader.MoveToAttribute(0)
            Dim Attrib1 As String = reader.Value
            reader.MoveToAttribute(1)
            Dim Attrib2 As String = reader.Value

            '*
            '*  Move reader back to element
            '*
            reader.MoveToElement()

            '*
            '*  Use Attributes 2 and 1 for text display
            '*
            Message = String.Format("{0}   [{1}]", Attrib2, Attrib1)

        End If

        PrepareEmployeeDisplayText = Message
    End Function 'PrepareEmployeeDisplayText

    '***************************************************************
    '*    GetAttributeList
    '*      Loop through attribute list adding name/value pairs onto string:
    '*          name1='value1' name2='value2' ...
    '***************************************************************
    Public Function GetAttributeList(ByVal reader As XmlReader) As String
        Dim attribList As String

        ' Each pair ends with a space, for example "ID='5' Name='x' ". With no attributes,
        ' attribList stays Nothing, and String.Format renders that as empty.
        While (reader.MoveToNextAttribute())
            attribList &= String.Format("{0}='{1}' ", reader.Name, reader.Value)
        End While
        ' This puts the reader back on the element, so the caller's reader.Name gives the
        ' element name and not the last attribute's name.
        reader.MoveToElement()

        Return attribList
    End Function

    '***************************************************************
    '*    ButtonBlob_Click
    '***************************************************************
    Private Sub ButtonBlob_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonBlob.Click
        '*
        '*  Create Transact Sql command with Xml reader to access notes column from xmlnet database
        '* 
        Dim scn As String = ConfigurationManager.ConnectionStrings("xmlnet").ConnectionString
        Dim sqry As String = "SELECT notes FROM employees"
        Dim cn As New SqlConnection(scn)

        Dim cmd As New SqlCommand(sqry, cn)

        cn.Open()
        Try
            ' ExecuteXmlReader parses the returned column as XML, so the stored notes must be
            ' markup that can be read as an XML fragment.
            Dim reader As XmlReader = cmd.ExecuteXmlReader()

            ProcessNotes(reader)

            reader.Close()
        Finally
            cn.Close()
        End Try

    End Sub

    '***************************************************************
    '*    ProcessNotes
    '*    
    '*      Read notes html field and show each of its text parts
    '***************************************************************
    Public Sub ProcessNotes(ByVal reader As XmlReader)
        ' Each text node in the notes markup gets its own message box.
        Try
            While reader.Read
                If reader.NodeType = XmlNodeType.Text Then
                    MessageBox.Show(reader.Value)
                End If
            End While
        Catch
        Finally
            MessageBox.Show("Closed...")
        End Try
    End Sub

End Class
