' Moves one clustered virtual machine from its current node to another Up node in the same
' cluster, using WMI's MSCluster namespace. The constructor stores the VM identity, the source
' node and the cluster ID. Load uses them to fill the destination list from the database. The
' Migrate click uses them to find the VM's cluster resource group, call MoveToNewNodeEx on it, and
' log the move when the call succeeds. A missing resource group, a nonzero return code and any
' exception each show a red status and re-enable Migrate so the operator can retry.
Imports System.Management

Public Class frmMigrate
    Inherits Form

    ''' <summary>
    ''' These four values are set once in the constructor and only read afterwards. _sourceNode is
    ''' both left out of the destination list and used as the fallback WMI target, and _vmName is
    ''' matched against cluster resource names.
    ''' </summary>
    Private _vmGuid As String
    Private _vmName As String
    Private _sourceNode As String
    Private _clusterID As Integer

    Public Sub New(ByVal vmGuid As String, ByVal vmName As String, _
                   ByVal sourceNode As String, ByVal clusterID As Integer)
        _vmGuid = vmGuid
        _vmName = vmName
        _sourceNode = sourceNode
        _clusterID = clusterID
        InitializeComponent()
    End Sub

    Private Sub frmMigrate_Load(ByVal sender As Object, ByVal e As EventArgs) _
        Handles MyBase.Load
        ApplyTheme()
        Me.Text = $"Migrate — {_vmName}"
        lblVMName.Text = _vmName
        lblSourceNode.Text = $"Source node: {_sourceNode}"

        ' Populate destination node list (exclude source node)
        cboDestNode.Items.Clear()
        ' A node is offered only if its State column is exactly "Up" and its name differs from the
        ' source node. For example, with nodes A (Up), B (Down) and C (Up) and source A, only C is
        ' listed.
        Dim nodes = DatabaseManager.GetNodesByCluster(_clusterID)
        For Each row As DataRow In nodes.Rows
            Dim nodeName = row("NodeName").ToString()
            If nodeName <> _sourceNode AndAlso row("State").ToString() = "Up" Then
                cboDestNode.Items.Add(nodeName)
            End If
        Next
        ' Preselecting index 0 means the null check in the click handler can only trigger on an
        ' empty list, and an empty list disables Migrate at once.
        If cboDestNode.Items.Count > 0 Then
            cboDestNode.SelectedIndex = 0
            lblStatus.Text = "Select a destination node and click Migrate." & vbCrLf & _
                             "Uses the cluster's configured migration type."
        Else
            lblStatus.Text = "No other Up nodes available for migration."
            btnMigrate.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Applies fixed dark-theme colors. btnMigrate_Click later overrides lblStatus.ForeColor for
    ''' each outcome: cyan while working, green on success, red on failure.
    ''' </summary>
    Private Sub ApplyTheme()
        Me.BackColor = ColorTranslator.FromHtml("#1A1D23")
        pnlHeader.BackColor = ColorTranslator.FromHtml("#13151A")
        pnlButtons.BackColor = ColorTranslator.FromHtml("#13151A")
        lblVMName.ForeColor = ColorTranslator.FromHtml("#00D4FF")
        lblSourceNode.ForeColor = ColorTranslator.FromHtml("#555B66")
        lblDestLabel.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        lblStatus.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        cboDestNode.BackColor = ColorTranslator.FromHtml("#22262F")
        cboDestNode.ForeColor = Color.White
        btnMigrate.FlatStyle = FlatStyle.Flat
        btnMigrate.FlatAppearance.BorderColor = ColorTranslator.FromHtml("#9B59B6")
        btnMigrate.BackColor = ColorTranslator.FromHtml("#1A0F2E")
        btnMigrate.ForeColor = ColorTranslator.FromHtml("#9B59B6")
        btnMigrate.Cursor = Cursors.Hand
        btnCancel.FlatStyle = FlatStyle.Flat
        btnCancel.FlatAppearance.BorderColor = ColorTranslator.FromHtml("#2A2E38")
        btnCancel.BackColor = ColorTranslator.FromHtml("#22262F")
        btnCancel.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        btnCancel.Cursor = Cursors.Hand
    End Sub

    Private Sub btnMigrate_Click(ByVal sender As Object, ByVal e As EventArgs) _
        Handles btnMigrate.Click

        If cboDestNode.SelectedItem Is Nothing Then
            MsgBox("Please select a destination node.", MsgBoxStyle.Exclamation)
            Return
        End If

        Dim destNode = cboDestNode.SelectedItem.ToString()
        lblStatus.Text = $"Initiating migration to {destNode}..."
        lblStatus.ForeColor = ColorTranslator.FromHtml("#00D4FF")
        ' Refresh repaints the form right away so the status shows before the blocking WMI calls
        ' below. They run on the UI thread, and the form cannot paint again until they return.
        btnMigrate.Enabled = False
        Me.Refresh()

        Try
            ' Get cluster FQDN — WMI connects to the cluster virtual name,
            ' falling back to the source node
            Dim clusterTarget As String = ""
            Dim fqdnObj = DatabaseManager.ExecuteScalar(
                "SELECT ClusterFQDN FROM Clusters WHERE ClusterID = @id",
                New System.Data.SqlClient.SqlParameter("@id", _clusterID))
            ' A missing value (Nothing) or an empty string both end in the source-node fallback on
            ' the next line.
            If fqdnObj IsNot Nothing Then clusterTarget = fqdnObj.ToString()
            If String.IsNullOrEmpty(clusterTarget) Then clusterTarget = _sourceNode

            Dim scope As New ManagementScope(
                $"\\{clusterTarget}\root\MSCluster",
                New ConnectionOptions With {
                    .Impersonation = ImpersonationLevel.Impersonate,
                    .Authentication = AuthenticationLevel.PacketPrivacy,
                    .EnablePrivileges = True,
                    .Timeout = TimeSpan.FromSeconds(60)
                })
            ' Connect throws if the host is unreachable or access is denied, which lands in the
            ' Catch below.
            scope.Connect()

            ' Get resource group from MSCluster_Resource
            Dim resGroup As String = ""
            Using sr As New ManagementObjectSearcher(scope,
                New ObjectQuery("SELECT * FROM MSCluster_Resource WHERE Type='Virtual Machine'"))
                For Each mo As ManagementObject In sr.Get()
                    Dim resName = If(mo("Name") Is Nothing, "", mo("Name").ToString())
                    ' A resource that equals the VM name, or equals it with the "Virtual Machine "
                    ' prefix, is taken at once. The first one that merely contains it is kept
                    ' only until such an exact match turns up.
                    Dim exact = resName.Equals(_vmName, StringComparison.OrdinalIgnoreCase) OrElse
                       resName.Equals("Virtual Machine " & _vmName, StringComparison.OrdinalIgnoreCase)
                    ' Example with VM "web01": resource "web010" contains the name and fills
                    ' resGroup first. A later "Virtual Machine web01" is exact, so it overwrites
                    ' resGroup and ends the loop.
                    If exact OrElse (resGroup = "" AndAlso
                       resName.IndexOf(_vmName, StringComparison.OrdinalIgnoreCase) >= 0) Then
                        Try
                            ' A missing OwnerGroup makes ToString throw, and the exception is
                            ' swallowed. resGroup keeps its value, and an empty one leads to the
                            ' "Could not find" message below.
                            resGroup = mo("OwnerGroup").ToString()
                        Catch
                        End Try
                        If exact Then Exit For
                    End If
                Next
            End Using

            If String.IsNullOrEmpty(resGroup) Then
                lblStatus.Text = "✘ Could not find resource group for: " & _vmName
                lblStatus.ForeColor = ColorTranslator.FromHtml("#FF4444")
                btnMigrate.Enabled = True
                Return
            End If

            ' Call MoveToNewNodeEx and check return code.
            Dim safeGroup = resGroup.Replace("\", "\\").Replace("'", "\'")
            ' Backslashes are doubled before quotes are escaped, so the backslashes added for
            ' quotes are not doubled again. A group named O'Brien\Lab becomes O\'Brien\\Lab inside
            ' the WQL string literal.
            Using rgS As New ManagementObjectSearcher(scope,
                New ObjectQuery($"SELECT * FROM MSCluster_ResourceGroup WHERE Name='{safeGroup}'"))
                For Each grp As ManagementObject In rgS.Get()
                    Dim inParams = grp.GetMethodParameters("MoveToNewNodeEx")
                    inParams("NodeName") = destNode
                    inParams("Flags") = 32
                    ' InvokeMethod returns the out-parameters object, and its ReturnValue is read.
                    ' Zero counts as success, and any other value is shown as is.
                    Dim retVal = CInt(grp.InvokeMethod("MoveToNewNodeEx",
                                         inParams, Nothing)("ReturnValue"))
                    If retVal = 0 Then
                        ' The move is logged only after a zero return code, and before
                        ' DialogResult is set. If logging throws, the Catch reports the error and
                        ' the dialog stays open.
                        DatabaseManager.LogVMMovement(_clusterID, _vmGuid, _vmName,
                            _sourceNode, destNode, "Migration",
                            "Initiated by operator via Hyper-V This!")
                        lblStatus.Text = $"✔ Migration to {destNode} initiated!"
                        lblStatus.ForeColor = ColorTranslator.FromHtml("#00CC66")
                        Me.DialogResult = DialogResult.OK
                    Else
                        lblStatus.Text = $"✘ MoveToNewNodeEx returned code {retVal}"
                        lblStatus.ForeColor = ColorTranslator.FromHtml("#FF4444")
                        btnMigrate.Enabled = True
                    End If
                    ' Only the first group returned by the query is acted on.
                    Exit For
                Next
            End Using

        Catch ex As Exception
            lblStatus.Text = "✘ Error: " & ex.Message
            lblStatus.ForeColor = ColorTranslator.FromHtml("#FF4444")
            btnMigrate.Enabled = True
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) _
        Handles btnCancel.Click
        ' Setting DialogResult closes a dialog shown modally, and Close also ends a form shown
        ' without ShowDialog.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
