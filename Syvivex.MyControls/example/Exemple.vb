' Example caller of Syvivex.MyControls: a form with a ByteTextBox, a TimeSpanControl, an
' IpAddressControl and a TreeView in GroupBoxes. Once shown it prints what each control holds, and
' again whenever a value changes. Usage: xvfb-run -a mono Syvivex.MyControls.Exemple.exe
Imports Syvivex.MyControls

Module Exemple

    Sub Main()
        ' Five bytes with OctetsParLigne at 4 make the text run past one line, which Multiline
        ' allows.
        Dim Octets As New ByteTextBox With {.Multiline = True, .OctetsParLigne = 4, .Value = {&H45, &H6C, &H69, &H74, &H65}, .Dock = DockStyle.Fill}
        ' The argument order is days, hours, minutes, seconds, milliseconds, so the value is 1 h 2
        ' min 3 s 45 ms.
        Dim Duree As New TimeSpanControl With {.Value = New TimeSpan(0, 1, 2, 3, 45), .Dock = DockStyle.Top}
        Dim Adresse As New IpAddressControl With {.Value = Net.IPAddress.Loopback, .Dock = DockStyle.Top}
        Dim Arbre As New Syvivex.MyControls.TreeView With {.Dock = DockStyle.Fill, .EmpecherSelectionNoeudParent = True}
        ' Nodes.Add returns the node it creates, so "Finale A" becomes the child of the root
        ' "Course".
        Arbre.Nodes.Add("Course").Nodes.Add("Finale A")
        Dim Form As New Form With {.Text = "Syvivex.MyControls", .Size = New Size(420, 360)}
        Dim Groupes As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        For Each Controle As Control In New Control() {Octets, Duree, Adresse, Arbre}
            ' Each control gets its own GroupBox titled with its type name. The blank 16 by 16
            ' bitmap moves the title text right by 16 + MARGE_TITRE: it starts at 3 × 3 + 19 = 28
            ' px.
            Dim Groupe As New Syvivex.MyControls.GroupBox With {.Text = Controle.GetType.Name, .Size = New Size(190, 150), .Image = New Bitmap(16, 16)}
            Groupe.Controls.Add(Controle)
            Groupes.Controls.Add(Groupe)
        Next
        Form.Controls.Add(Groupes)
        ' Until a node is selected the node part prints empty. After that, FullPath joins the node
        ' texts from the root down.
        Dim Afficher As Action = Sub() Console.WriteLine("Octets : " & BitConverter.ToString(Octets.Value) & " ; durée : " & Duree.Text & " ; adresse : " & Adresse.Value.ToString & " ; noeud : " & If(Arbre.SelectedNode Is Nothing, "", Arbre.SelectedNode.FullPath))
        AddHandler Form.Shown, Sub()
                                   ' The root is selected on Shown, so the first line printed
                                   ' already names a node.
                                   Arbre.SelectedNode = Arbre.Nodes(0)
                                   Afficher()
                               End Sub
        AddHandler Octets.TextChanged, Sub() Afficher()
        AddHandler Duree.ValueChanged, Sub() Afficher()
        ' IpAddressControl raises no event of its own for a new value, so the printout follows
        ' TextChanged. Value then reparses the text each time.
        AddHandler Adresse.TextChanged, Sub() Afficher()
        Application.Run(Form)
    End Sub

End Module
