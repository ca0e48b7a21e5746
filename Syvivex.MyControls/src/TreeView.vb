''' <summary>
''' Extends the WinForms TreeView with three optional behaviours, each switched on by a flag.
''' Selecting a root node expands it and collapses the previously selected branch, a node with
''' children cannot stay selected, and a double-click cannot expand or collapse a node. OnMouseDown
''' and OnMouseUp set and clear _DoubleClic around a double-click press, and the expand and collapse
''' handlers check it. OnValidating paints the selected node in highlight colours and remembers it,
''' and OnAfterSelect restores that node's colours on the next selection.
''' </summary>
Public Class TreeView
    Inherits System.Windows.Forms.TreeView

#Region "PROPRIETES PUBLIC ET PRIVEES"


    Private _DevelopperNoeudReduireAutresNoeuds As Boolean
    Private _EmpecherSelectionNoeudParent As Boolean
    Private _EmpecherDevelopperReduireDoubleClic As Boolean
    Private _DoubleClic As Boolean
    ''' <summary>
    ''' Node painted with highlight colours by OnValidating, and reset to the tree's colours in
    ''' OnAfterSelect.
    ''' </summary>
    Private _NoeudPrecedentSelectionne As TreeNode

#End Region

#Region "VARIABLES POUR PERSONNALISER LES PROPRIETES SUR LE CONTROLE"


    Public Overloads Property DoubleBuffered() As Boolean
        Get
            Return MyBase.DoubleBuffered
        End Get
        Set(ByVal value As Boolean)
            MyBase.DoubleBuffered = value
        End Set
    End Property

    ' *** DevelopperNoeudReduireAutresNoeuds ***
    ' <summary> Active ou désactive le dévelopement des nouds et réduire les autres sans avoir besoin de cliquer dessus sur le petit + ou -
    ' Parent : Vrai ou Faux </summary>
    Public Property DevelopperNoeudReduireAutresNoeuds() As Boolean
        Get
            Return _DevelopperNoeudReduireAutresNoeuds
        End Get
        Set(ByVal value As Boolean)
            ' Collapses every node and clears the selection, so the rule starts with no root
            ' expanded.
            _DevelopperNoeudReduireAutresNoeuds = value
            CollapseAll()
            SelectedNode = Nothing
        End Set
    End Property

    Public Property EmpecherDevelopperReduireDoubleClic() As Boolean
        Get
            Return _EmpecherDevelopperReduireDoubleClic
        End Get
        Set(ByVal value As Boolean)
            _EmpecherDevelopperReduireDoubleClic = value
        End Set
    End Property

    ' *** EmpecherSelectionNoeudParent ***
    ' <summary> Active ou désactive le controle que le noeud sélectionné ne soit pas un parent
    ' Parent : Vrai ou Faux</summary>
    Public Property EmpecherSelectionNoeudParent() As Boolean
        Get
            Return _EmpecherSelectionNoeudParent
        End Get
        Set(ByVal value As Boolean)
            _EmpecherSelectionNoeudParent = value
        End Set
    End Property

#End Region

#Region "CONSTRUCTEUR ET INITIALISATION"

    Public Sub New()
        MyBase.DoubleBuffered = False
        _DevelopperNoeudReduireAutresNoeuds = False
        _EmpecherDevelopperReduireDoubleClic = False
        _EmpecherSelectionNoeudParent = False
    End Sub

#End Region

#Region "GESTION DES EVENEMENTS"

    Protected Overrides Sub OnBeforeSelect(ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
        MyBase.OnBeforeSelect(e)
        ' Only root nodes trigger this. The previously selected root, or the direct parent of a
        ' selected child, is collapsed unless it is the node being selected, and nodes are matched
        ' by GetHashCode. A previous selection two levels deep collapses only its direct parent.
        If _DevelopperNoeudReduireAutresNoeuds AndAlso e.Node.Parent Is Nothing Then
            If SelectedNode IsNot Nothing Then
                If SelectedNode.Parent Is Nothing Then
                    If SelectedNode.GetHashCode <> e.Node.GetHashCode Then
                        SelectedNode.Collapse()
                    End If
                Else
                    If SelectedNode.Parent.GetHashCode <> e.Node.GetHashCode Then
                        SelectedNode.Parent.Collapse()
                    End If
                End If
            End If
            If Not e.Node.IsExpanded Then
                e.Node.Expand()
            End If
        End If
        ' Selecting a node with children is cancelled and moved to its first child. Assigning
        ' SelectedNode raises BeforeSelect again, so the move repeats until it reaches a node
        ' without children.
        If _EmpecherSelectionNoeudParent AndAlso e.Node.Nodes.Count > 0 Then
            e.Cancel = True
            SelectedNode = e.Node.Nodes(0)
        End If
    End Sub

    Protected Overrides Sub OnAfterSelect(ByVal e As System.Windows.Forms.TreeViewEventArgs)
        ' Resets the node highlighted by OnValidating to the tree's own colours once a selection
        ' completes.
        If _NoeudPrecedentSelectionne IsNot Nothing Then
            _NoeudPrecedentSelectionne.BackColor = Me.BackColor
            _NoeudPrecedentSelectionne.ForeColor = Me.ForeColor
        End If
        MyBase.OnAfterSelect(e)
    End Sub

    Protected Overrides Sub OnBeforeCollapse(ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
        ' _DoubleClic is set from the click count in OnMouseDown and cleared in OnMouseUp.
        If _DoubleClic AndAlso _EmpecherDevelopperReduireDoubleClic Then
            e.Cancel = True
        End If
        MyBase.OnBeforeCollapse(e)
    End Sub

    Protected Overrides Sub OnBeforeExpand(ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
        If _DoubleClic AndAlso _EmpecherDevelopperReduireDoubleClic Then
            e.Cancel = True
        End If
        MyBase.OnBeforeExpand(e)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        If e.Clicks >= 2 Then
            _DoubleClic = True
        Else
            _DoubleClic = False
        End If
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' The block lasts only for the press of the double-click.
        _DoubleClic = False
        MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnNodeMouseClick(ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs)
        ' A right-click also selects the node under the pointer. Other buttons keep the base
        ' behaviour.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            SelectedNode = e.Node
        End If
        MyBase.OnNodeMouseClick(e)
    End Sub

    Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
        ' When the control validates on losing focus, the selected node is painted in the
        ' highlight colours, so it stays visible without focus.
        If SelectedNode IsNot Nothing Then
            SelectedNode.BackColor = Drawing.Color.FromKnownColor(Drawing.KnownColor.Highlight)
            SelectedNode.ForeColor = Drawing.Color.FromKnownColor(Drawing.KnownColor.HighlightText)
            _NoeudPrecedentSelectionne = SelectedNode
        End If
        MyBase.OnValidating(e)
    End Sub

#End Region

End Class
