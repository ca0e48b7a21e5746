Imports System.Reflection
Imports Syvivex.MyControls

''' <summary>
''' Syvivex.MyControls at work, on a form shown under Xvfb: keys go through the controls' own
''' OnKeyDown and OnKeyPress, as the message loop would call them, or through the window procedure
''' where the base text box's own handling matters.
''' </summary>
<TestFixture>
Public Class MyControlsTests

    Private _Form As Form

    <SetUp>
    Public Sub Preparer()
        _Form = New Form
        _Form.Show()
    End Sub

    <TearDown>
    Public Sub Fermer()
        _Form.Close()
    End Sub

    Private Function Ajouter(Of T As {Control, New})() As T
        Dim Controle As New T
        _Form.Controls.Add(Controle)
        Return Controle
    End Function

    Private Sub Touche(ByVal Controle As Control, ByVal Touche As Keys)
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Controle, {New KeyEventArgs(Touche)})
    End Sub

    Private Sub Taper(ByVal Controle As Control, ByVal Texte As String)
        For Each Caractere As Char In Texte
            GetType(Control).GetMethod("OnKeyPress", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Controle, {New KeyPressEventArgs(Caractere)})
        Next
    End Sub

    ''' <summary>
    ''' Sends a key message to the control's window procedure, where the base text box itself
    ''' acts on what the handlers leave to it.
    ''' </summary>
    Private Sub Message(ByVal Controle As Control, ByVal Msg As Integer, ByVal Touche As Integer)
        GetType(Control).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Controle, {Windows.Forms.Message.Create(Controle.Handle, Msg, New IntPtr(Touche), IntPtr.Zero)})
    End Sub

    ''' <summary>
    ''' Presses and releases Touche through the messages, with the character it types, if any.
    ''' </summary>
    Private Sub Frapper(ByVal Controle As Control, ByVal Touche As Keys, Optional ByVal Caractere As Char = Nothing)
        Message(Controle, &H100, Touche)
        If Caractere <> Nothing Then Message(Controle, &H102, AscW(Caractere))
        Message(Controle, &H101, Touche)
    End Sub

    <Test>
    Public Sub ByteTextBoxAfficheEtSaisitDesOctets()
        Dim Octets As ByteTextBox = Ajouter(Of ByteTextBox)()
        Octets.OctetsParLigne = 2
        Octets.Value = {&H1, &HAB, &HFF, 0, &H10}
        Assert.That(Octets.Text, [Is].EqualTo("01 AB" & vbCrLf & "FF 00" & vbCrLf & "10"))
        ' The last two hex digits typed make the byte; a move starts the next byte afresh.
        Taper(Octets, "3a")
        Touche(Octets, Keys.Down)
        Taper(Octets, "7")
        Assert.That(Octets.Value, [Is].EqualTo({&H3A, &HAB, &H7, 0, &H10}))
        ' Left from the first byte wraps to the last.
        Touche(Octets, Keys.Up)
        Touche(Octets, Keys.Left)
        Touche(Octets, Keys.Delete)
        Assert.That(Octets.Value(4), [Is].EqualTo(0))
        Octets.Text = "12-zz 34"
        Assert.That(Octets.Value, [Is].EqualTo({&H12, 0, &H34}))
        ' The text shown, line breaks and all, reads back as the same bytes.
        Octets.Text = "01 AB" & vbCrLf & "FF"
        Assert.That(Octets.Value, [Is].EqualTo({&H1, &HAB, &HFF}))
        Octets.RemiseZero()
        Assert.That(Octets.Text, [Is].EqualTo("00 00" & vbCrLf & "00"))
        Octets.ReadOnly = True
        Taper(Octets, "5")
        Assert.That(Octets.Value, [Is].EqualTo({0, 0, 0}))
        Frapper(Octets, Keys.D5, "5"c)
        Frapper(Octets, Keys.Back, ChrW(8))
        Frapper(Octets, Keys.Delete)
        Assert.That(Octets.Text, [Is].EqualTo("00 00" & vbCrLf & "00"))
        ' One byte per line breaks after every byte but the last.
        Octets.TotalOctets = 5
        Octets.OctetsParLigne = 1
        Assert.That(Octets.Text, [Is].EqualTo(String.Join(vbCrLf, Enumerable.Repeat("00", 5))))
    End Sub

    <Test>
    Public Sub TimeSpanControlAfficheEtModifieSesChamps()
        Dim Duree As TimeSpanControl = Ajouter(Of TimeSpanControl)()
        Duree.Value = New TimeSpan(0, 1, 2, 3, 45)
        Assert.That(Duree.Text, [Is].EqualTo("01 : 02 : 03 . 045"))
        Duree.UpButton()
        Assert.That(Duree.Value, [Is].EqualTo(New TimeSpan(0, 2, 2, 3, 45)))
        ' Down on minutes goes 02, 01, 00, then wraps to 59 without touching the hours.
        Touche(Duree, Keys.Right)
        For i As Integer = 1 To 3
            Duree.DownButton()
        Next
        Assert.That(Duree.Text, [Is].EqualTo("02 : 59 : 03 . 045"))
        ' Digits shift in; one past the field's maximum starts over from the last digit.
        Touche(Duree, Keys.Right)
        Taper(Duree, "47")
        Assert.That(Duree.Text, [Is].EqualTo("02 : 59 : 47 . 045"))
        Taper(Duree, "8")
        Assert.That(Duree.Value, [Is].EqualTo(New TimeSpan(0, 2, 59, 8, 45)))
        ' A digit key that gives a symbol types nothing; one wheel notch steps once.
        Taper(Duree, "&")
        GetType(Control).GetMethod("OnMouseWheel", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Duree, {New MouseEventArgs(MouseButtons.None, 0, 0, 0, 120)})
        Assert.That(Duree.Value, [Is].EqualTo(New TimeSpan(0, 2, 59, 9, 45)))
        Duree.ReadOnly = True
        Frapper(Duree.Controls.OfType(Of TextBox).First, Keys.D1, "1"c)
        Frapper(Duree.Controls.OfType(Of TextBox).First, Keys.Delete)
        Assert.That(Duree.Text, [Is].EqualTo("02 : 59 : 09 . 045"))
        Duree.ReadOnly = False
        Duree.Format = "mm:ss"
        Duree.Value = TimeSpan.FromSeconds(-5)
        Assert.That(Duree.Text, [Is].EqualTo("00:00"))
    End Sub

    <Test>
    Public Sub TreeViewDeveloppeUneRacineEtDescendVersUneFeuille()
        Dim Arbre As Syvivex.MyControls.TreeView = Ajouter(Of Syvivex.MyControls.TreeView)()
        Dim A As TreeNode = Arbre.Nodes.Add("A")
        Dim A1 As TreeNode = A.Nodes.Add("A1")
        Dim A11 As TreeNode = A1.Nodes.Add("A11")
        Dim B As TreeNode = Arbre.Nodes.Add("B")
        B.Nodes.Add("B1")
        Arbre.DevelopperNoeudReduireAutresNoeuds = True
        Arbre.SelectedNode = A
        Assert.That(A.IsExpanded, [Is].True)
        Arbre.SelectedNode = B
        Assert.That(B.IsExpanded And Not A.IsExpanded, [Is].True)
        Arbre.DevelopperNoeudReduireAutresNoeuds = False
        Arbre.EmpecherSelectionNoeudParent = True
        Arbre.SelectedNode = A
        Assert.That(Arbre.SelectedNode, [Is].SameAs(A11))
        ' The block on expanding ends with the double-click that set it.
        Arbre.EmpecherDevelopperReduireDoubleClic = True
        For Each Methode As String In {"OnMouseDown", "OnMouseUp"}
            GetType(Control).GetMethod(Methode, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Arbre, {New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0)})
        Next
        B.Expand()
        Assert.That(B.IsExpanded, [Is].True)
    End Sub

    <Test>
    Public Sub IpAddressControlLitChaquePartieEnDecimal()
        Dim Adresse As IpAddressControl = Ajouter(Of IpAddressControl)()
        Adresse.Value = IPAddress.Parse("192.168.1.10")
        Assert.That(Adresse.Text, [Is].EqualTo("192 . 168 . 001 . 010"))
        Assert.That(Adresse.Value, [Is].EqualTo(IPAddress.Parse("192.168.1.10")))
        Adresse.Text = "010.008.300"
        Assert.That(Adresse.Value, [Is].EqualTo(IPAddress.Parse("10.8.0.0")))
    End Sub

End Class
