''' <summary>
''' Felhasználói felület: fájl megjelenítő, beállítások, XSD megtekintő
''' </summary>
Public Class UIUtils
    ''' <summary>
    ''' TXT vagy XML fájl megjelenítése (az XML tagoltan)
    ''' </summary>
    ''' <param name="fileName">A fájl elérési útvonala</param>
    Public Shared Sub FileViewer(ByVal fileName As String)
        ' Reads the whole file into memory. The extension test upper-cases the extension, so
        ' ".xml" and ".Xml" are both reformatted. An .xml file that does not parse makes PrettyXML
        ' throw before the window opens.
        Dim text As String = File.ReadAllText(fileName)
        If Path.GetExtension(fileName).ToUpper = ".XML" Then text = Utils.PrettyXML(text)
        ' Using disposes the form after ShowDialog returns, and ShowDialog blocks until the viewer
        ' is closed.
        Using frm As New frmFileViewer
            frm.RichTextBox1.Text = text
            frm.Text = Path.GetFileName(fileName)
            frm.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Beállítások szerkesztése; OK esetén mentés
    ''' </summary>
    ''' <param name="appsettings">A betöltött AppSettings példány</param>
    Public Shared Sub Settings(ByVal appsettings As Object)
        ' The PropertyGrid edits appsettings in place, so changes made before Cancel stay in the
        ' in-memory object. Only OK writes them out through its Save method, which is called
        ' late-bound because the parameter is typed Object.
        Using frm As New Form With {.Text = "Beállítások", .Size = New Drawing.Size(600, 600), .StartPosition = FormStartPosition.CenterScreen}
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Right}
            Dim cancel As New Button With {.Text = "Mégse", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Right}
            Dim pnl As New Panel With {.Dock = DockStyle.Bottom, .Height = 30}
            pnl.Controls.AddRange({ok, cancel})
            frm.Controls.Add(New PropertyGrid With {.Dock = DockStyle.Fill, .SelectedObject = appsettings})
            ' WinForms docks the last-added control first, so the bottom panel takes its 30 pixels
            ' before the grid fills the rest; swapping these Add calls would let the grid cover
            ' the buttons.
            frm.Controls.Add(pnl)
            ' Enter and Escape then close the dialog with the buttons' DialogResult values.
            frm.AcceptButton = ok
            frm.CancelButton = cancel
            If frm.ShowDialog() = DialogResult.OK Then appsettings.Save()
        End Using
    End Sub

    ''' <summary>
    ''' XSD megtekintő/szótárazó: az elemek fája, a kiválasztott elem típusa, megszorításai, leírása
    ''' </summary>
    ''' <param name="path">Az XSD fájl; üres esetén Utils.XSDFilePath</param>
    Public Shared Sub ShowViewer(ByVal path As String)
        If String.IsNullOrEmpty(path) Then path = Utils.XSDFilePath
        Dim ss As New Schema.XmlSchemaSet
        ss.Add(Nothing, path)
        ' Compile fills ElementSchemaType and ContentTypeParticle, which ElementNode and
        ' ElementInfo read; without it they are null. Adding with a Nothing namespace takes the
        ' schema's own targetNamespace.
        ss.Compile()
        Using frm As New Form With {.Text = "XSD megtekintő - " & IO.Path.GetFileName(path), .Size = New Drawing.Size(1000, 700), .StartPosition = FormStartPosition.CenterScreen}
            Dim tv As New TreeView With {.Dock = DockStyle.Left, .Width = 450, .HideSelection = False}
            Dim tb As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both}
            ' Only top-level elements become roots; local elements appear beneath them through
            ' ElementNode.
            For Each el As Schema.XmlSchemaElement In ss.GlobalElements.Values
                tv.Nodes.Add(ElementNode(el, 0))
            Next
            ' Each node's Tag holds its XmlSchemaElement, so selecting a node rebuilds the text
            ' box from that element.
            AddHandler tv.AfterSelect, Sub(s, e) tb.Text = ElementInfo(e.Node.Tag)
            frm.Controls.Add(tb)
            ' The controls are added in reverse of their visual order, for the same docking reason
            ' as in Settings: the tree docks left first, the splitter beside it, and the text box
            ' fills what remains.
            frm.Controls.Add(New Splitter With {.Dock = DockStyle.Left})
            frm.Controls.Add(tv)
            frm.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Az elem faága a komplex típus gyermek elemeivel (rekurzió ellen mélységkorláttal)
    ''' </summary>
    Private Shared Function ElementNode(ByVal el As Schema.XmlSchemaElement, ByVal depth As Integer) As TreeNode
        Dim n As New TreeNode(el.QualifiedName.Name) With {.Tag = el}
        Dim ct = TryCast(el.ElementSchemaType, Schema.XmlSchemaComplexType)
        ' Simple-typed elements stay leaves. Roots start at depth 0 and each nesting level adds 1,
        ' so a self-referencing type stops expanding once a node at depth 30 is reached.
        If ct IsNot Nothing AndAlso depth < 30 Then AddParticle(n, ct.ContentTypeParticle, depth + 1)
        Return n
    End Function

    Private Shared Sub AddParticle(ByVal n As TreeNode, ByVal p As Schema.XmlSchemaParticle, ByVal depth As Integer)
        ' Sequence, choice and all groups are flattened into the same parent node; particles of
        ' any other kind, such as wildcards, add nothing.
        If TypeOf p Is Schema.XmlSchemaElement Then
            n.Nodes.Add(ElementNode(p, depth))
        ElseIf TypeOf p Is Schema.XmlSchemaGroupBase Then
            For Each c In CType(p, Schema.XmlSchemaGroupBase).Items
                AddParticle(n, c, depth)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A kiválasztott elem leírása: név, típus, előfordulás, megszorítások, dokumentáció
    ''' </summary>
    Private Shared Function ElementInfo(ByVal el As Schema.XmlSchemaElement) As String
        Dim sb As New StringBuilder
        Dim t As Schema.XmlSchemaType = el.ElementSchemaType
        sb.AppendLine("Név: " & el.QualifiedName.ToString)
        sb.AppendLine("Típus: " & If(t.QualifiedName.IsEmpty, "(névtelen)", t.QualifiedName.ToString))
        ' An unbounded maxOccurs is stored as Decimal.MaxValue.
        sb.AppendLine("minOccurs: " & el.MinOccurs & ", maxOccurs: " & If(el.MaxOccurs = Decimal.MaxValue, "unbounded", el.MaxOccurs.ToString))
        sb.AppendLine("Megszorítások:")
        ' Walks the base-type chain so that facets inherited from base simple types are listed
        ' too. The loop ends at the first base that is not a simple type, and complex types list
        ' no facets.
        Do While TypeOf t Is Schema.XmlSchemaSimpleType
            Dim r = TryCast(CType(t, Schema.XmlSchemaSimpleType).Content, Schema.XmlSchemaSimpleTypeRestriction)
            If r IsNot Nothing Then
                For Each f As Schema.XmlSchemaFacet In r.Facets
                    ' The facet kind comes from its class name; for example,
                    ' XmlSchemaMaxLengthFacet gives "MaxLength: " followed by the facet value.
                    sb.AppendLine("  " & f.GetType.Name.Replace("XmlSchema", "").Replace("Facet", "") & ": " & f.Value)
                Next
            End If
            t = t.BaseXmlSchemaType
        Loop
        sb.AppendLine("Leírás:")
        If el.Annotation IsNot Nothing Then
            ' Only documentation items are read and appinfo is skipped; each markup node
            ' contributes its inner text on its own line.
            For Each d In el.Annotation.Items.OfType(Of Schema.XmlSchemaDocumentation)()
                For Each m As XmlNode In d.Markup
                    sb.AppendLine(m.InnerText)
                Next
            Next
        End If
        Return sb.ToString
    End Function
End Class
