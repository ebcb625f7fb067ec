Imports System.Web.UI.WebControls
Imports ElementIT.FileMetadata

''' <summary>
''' Page that lists the named metadata entries of a file or folder. It shows one entry in the edit
''' fields, adds or overwrites an entry by name, and deletes the selected one. The loaded collection
''' and the selected item are kept in session across postbacks.
''' </summary>
Public Class _Default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Item shown in the edit fields. It is restored from session on each load because page fields
    ''' are rebuilt on every request.
    ''' </summary>
    Protected SelectedMetadataItem As MetadataItem
    ''' <summary>
    ''' Collection for the loaded path. It is also kept in session so that handlers on later
    ''' postbacks can use it.
    ''' </summary>
    Protected metadataCollection As ElementIT.FileMetadata.FileMetadata

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lblLoaded As System.Web.UI.WebControls.Label
    Protected WithEvents btnDelete As System.Web.UI.WebControls.Button
    Protected WithEvents btnModify As System.Web.UI.WebControls.Button
    Protected WithEvents txtValue As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label6 As System.Web.UI.WebControls.Label
    Protected WithEvents txtSize As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblId As System.Web.UI.WebControls.Label
    Protected WithEvents cmbType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtName As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents txtPath As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstMetadata As System.Web.UI.WebControls.ListBox
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
    Protected WithEvents groupEdit As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnRead As System.Web.UI.WebControls.Button

    'The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Cleared on every request so a message shows only for the postback that raised it.
        lblMessage.Text = ""
        ' The dropdown items are added only on the first request and are kept by view state
        ' afterwards. Their texts must match the StreamType names, because GetTypeIndex compares
        ' item text with type.ToString.
        If Not Page.IsPostBack Then
            'Add Values in the dropdown list.
            cmbType.Items.Add(New ListItem("Data", "1"))
            cmbType.Items.Add(New ListItem("ExternalData", "2"))
            cmbType.Items.Add(New ListItem("SecurityData", "3"))
            cmbType.Items.Add(New ListItem("AlternateData", "4"))
            cmbType.Items.Add(New ListItem("Link", "5"))
            cmbType.Items.Add(New ListItem("PropertyData", "6"))
            cmbType.Items.Add(New ListItem("ObjectID", "7"))
            cmbType.Items.Add(New ListItem("ReparseData", "8"))
            cmbType.Items.Add(New ListItem("SparseDock", "9"))

            ' Loads Sample.txt from the page's physical folder as the initial file, which also
            ' stores the collection in session.
            ReadMetadata(Server.MapPath("") & "\Sample.txt")
            lblLoaded.Text = "Sample.txt metadata loaded"
        End If
        ' Page_Load runs before the postback's control event handlers, so those handlers see the
        ' values saved by earlier requests.
        If Not Session("SelectedMetadataItem") Is Nothing Then SelectedMetadataItem = CType(Session("SelectedMetadataItem"), MetadataItem)
        If Not Session("metadataCollection") Is Nothing Then metadataCollection = CType(Session("metadataCollection"), ElementIT.FileMetadata.FileMetadata)

    End Sub
    ''' <summary>
    ''' The value is decoded with the system default encoding, the same encoding btnModify_Click
    ''' uses to write it.
    ''' </summary>
    Private Sub ReadMetadataItem(ByRef metadata As MetadataItem)
        txtName.Text = metadata.Name
        txtSize.Text = metadata.Size.ToString
        cmbType.SelectedIndex = GetTypeIndex(metadata.Type)
        txtValue.Text = metadata.GetStringValue(System.Text.Encoding.Default)
    End Sub
    ''' <summary>
    ''' Linear search by item text. For example, a type named Link returns index 4, and an unmatched
    ''' type falls back to index 0, the Data entry.
    ''' </summary>
    Private Function GetTypeIndex(ByRef type As StreamType) As Integer
        For i As Integer = 0 To cmbType.Items.Count - 1
            If cmbType.Items(i).Text = type.ToString Then
                Return i
            End If
        Next
        Return 0
    End Function
    Private Sub ReadMetadata(ByRef filePath As String)
        ' Replaces the previous collection. The list and edit fields are rebuilt so no entries
        ' from the old path remain.
        metadataCollection = New ElementIT.FileMetadata.FileMetadata(filePath)
        Session("metadataCollection") = metadataCollection
        lstMetadata.Items.Clear()
        ResetModifyGroup()
        For Each metadata As MetadataItem In metadataCollection
            lstMetadata.Items.Add(metadata.Name)
        Next
        ' Enabled only once a collection exists, since btnModify_Click dereferences
        ' metadataCollection.
        btnModify.Enabled = True
    End Sub
    Private Sub ResetModifyGroup()
        ' Delete is allowed only while a list entry is selected, because btnDelete_Click removes
        ' the row at SelectedIndex.
        If Not lstMetadata.SelectedItem Is Nothing Then
            btnDelete.Enabled = True
        Else
            btnDelete.Enabled = False
        End If
        txtName.Text = ""
        cmbType.SelectedIndex = 0
        txtSize.Text = ""
        txtValue.Text = ""
    End Sub
    Private Sub lstMetadata_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstMetadata.SelectedIndexChanged
        ResetModifyGroup()
        If Not lstMetadata.SelectedItem Is Nothing Then
            ' Looks the item up by the list text, which is the metadata name added in ReadMetadata
            ' or btnModify_Click.
            SelectedMetadataItem = metadataCollection(lstMetadata.SelectedItem.ToString)
            Session("SelectedMetadataItem") = SelectedMetadataItem
            ReadMetadataItem(SelectedMetadataItem)
        Else
            ' Clearing the session copy stops a later request from restoring an old selection.
            Session("SelectedMetadataItem") = Nothing
        End If
    End Sub

    Private Sub btnModify_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnModify.Click
        ' The length and empty checks both exit before the collection is touched.
        If txtName.Text.Length > metadataCollection.MaxMetadataName Then
            lblMessage.Text = "Metadata name too long"
            Exit Sub
        End If
        If txtName.Text = "" Then
            lblMessage.Text = "Metadata name can't be empty"
            Exit Sub
        End If

        ' Computed before Add so it shows whether the name existed beforehand. Only a name that
        ' was not found gets a new list row.
        Dim bNewName As Boolean = (metadataCollection.IndexOf(txtName.Text) < 0)
        Dim metadata As MetadataItem
        metadata = metadataCollection.Add(txtName.Text)
        metadata.SetStringValue(txtValue.Text, System.Text.Encoding.Default)

        If bNewName Then
            lstMetadata.Items.Add(metadata.Name)
        End If
        Session("SelectedMetadataItem") = metadata
        ' Rows added by name have equal text and value, so this selects the row for the typed
        ' name.
        lstMetadata.SelectedValue = txtName.Text
        ' ResetModifyGroup clears the fields and sets the delete button from the new selection,
        ' then ReadMetadataItem refills the fields from the saved item.
        ResetModifyGroup()
        ReadMetadataItem(metadata)
    End Sub
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        ' Acts on the item restored from session in Page_Load, then removes the matching row at
        ' the selected index.
        SelectedMetadataItem.Delete(True)
        lstMetadata.Items.RemoveAt(lstMetadata.SelectedIndex)
        ResetModifyGroup()
    End Sub

    Private Sub btnRead_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRead.Click
        ' The path is read only if it exists as a file or folder and its full path begins with the
        ' application root folder. Otherwise the message is shown and the current collection stays
        ' loaded.
        If (System.IO.File.Exists(txtPath.Text) Or System.IO.Directory.Exists(txtPath.Text)) AndAlso System.IO.Path.GetFullPath(txtPath.Text).StartsWith(Server.MapPath("~/")) Then
            ReadMetadata(txtPath.Text)
            lblLoaded.Text = System.IO.Path.GetFileName(txtPath.Text) & " metadata loaded"
        Else
            lblMessage.Text = "File or folder '" & txtPath.Text & "' not exists!"
        End If
    End Sub
End Class
