' A dialog that adds a new row to the Clusters table or edits an existing one, depending on
' EditClusterID. Load applies the colours and, in edit mode, fills the text boxes from the
' database. The test button probes the host over WMI and may fill in an empty cluster name. Save
' validates the input, then inserts or updates, and closes with DialogResult.OK only when the
' write succeeds. EditClusterID has to be set before the form is shown, because Load reads it only
' once.
Imports System.Data.SqlClient
Imports System.Management

''' <summary>
''' Dialog for adding or editing a Hyper-V cluster connection.
''' Offers a WMI connectivity test.
''' </summary>
Public Class frmAddCluster
    ''' <summary>
    ''' Zero means add mode. Load tests &gt; 0 but Save tests = 0, so a negative value loads nothing
    ''' and Save still takes the UPDATE branch.
    ''' </summary>
    Public Property EditClusterID As Integer = 0

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub frmAddCluster_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The theme is applied in both modes, before any field is filled.
        ApplyTheme()
        If EditClusterID > 0 Then
            Me.Text = "Edit Cluster — Hyper-V This!"
            lblTitle.Text = "Edit Cluster"
            btnSave.Text = "Save Changes"
            LoadExistingCluster()
        End If
    End Sub

    Private Sub ApplyTheme()
        Me.BackColor = ColorTranslator.FromHtml("#1A1D23")
        pnlHeader.BackColor = ColorTranslator.FromHtml("#13151A")
        lblTitle.ForeColor = ColorTranslator.FromHtml("#00D4FF")
        ' Only the form's direct children are visited, so labels or text boxes inside containers
        ' such as pnlHeader keep their designer colours.
        For Each ctrl As Control In Me.Controls
            If TypeOf ctrl Is Label Then
                DirectCast(ctrl, Label).ForeColor = ColorTranslator.FromHtml("#8B95A5")
            End If
            If TypeOf ctrl Is TextBox Then
                With DirectCast(ctrl, TextBox)
                    .BackColor = ColorTranslator.FromHtml("#22262F")
                    .ForeColor = Color.White
                    .BorderStyle = BorderStyle.FixedSingle
                End With
            End If
        Next
    End Sub

    Private Sub LoadExistingCluster()
        Dim dt As DataTable = DatabaseManager.ExecuteQuery(
            "SELECT ClusterName, ClusterFQDN, Description FROM Clusters WHERE ClusterID = @id",
            New SqlClient.SqlParameter("@id", EditClusterID))
        ' If no row matches, the fields stay blank but the dialog is still in edit mode. DBNull
        ' columns become empty strings through ToString.
        If dt.Rows.Count > 0 Then
            txtClusterName.Text = dt.Rows(0)("ClusterName").ToString()
            txtFQDN.Text = dt.Rows(0)("ClusterFQDN").ToString()
            txtDescription.Text = dt.Rows(0)("Description").ToString()
        End If
    End Sub

    ' ---- Test WMI connectivity ----

    Private Sub btnTest_Click(sender As Object, e As EventArgs) Handles btnTest.Click
        If String.IsNullOrWhiteSpace(txtFQDN.Text) Then
            MsgBox("Please enter a Cluster FQDN or hostname.", MsgBoxStyle.Exclamation)
            Return
        End If

        lblTestResult.Text = "Testing..."
        lblTestResult.ForeColor = ColorTranslator.FromHtml("#00D4FF")
        ' The label is repainted before the WMI calls. Those calls block the UI thread for up to
        ' the 30-second timeout each, so without the repaint "Testing..." would never appear.
        Me.Refresh()

        Dim target As String = txtFQDN.Text.Trim()
        Dim success As Boolean = False

        ' ---- Attempt 1: Standard MSCluster_Cluster WMI query ----
        Try
            ' The MSCluster namespace is tried first because it confirms both that the host is
            ' reachable and that it is a cluster.
            Dim scope As New System.Management.ManagementScope(
                "\\" & target & "\root\MSCluster",
                New ConnectionOptions() With {
                    .Impersonation = ImpersonationLevel.Impersonate,
                    .Authentication = AuthenticationLevel.PacketPrivacy,
                    .EnablePrivileges = True,
                    .Timeout = TimeSpan.FromSeconds(30)
                })
            scope.Connect()
            Using s As New ManagementObjectSearcher(scope, New ObjectQuery("SELECT Name FROM MSCluster_Cluster"))
                ' Only the first returned object is used. Its name fills the cluster name box only
                ' when that box is empty, so a name the user typed is kept.
                For Each obj As ManagementObject In s.Get()
                    success = True
                    lblTestResult.Text = "✔ Connected! Cluster: " & obj("Name").ToString()
                    lblTestResult.ForeColor = ColorTranslator.FromHtml("#00CC66")
                    If String.IsNullOrWhiteSpace(txtClusterName.Text) Then
                        txtClusterName.Text = obj("Name").ToString()
                    End If
                    Exit For
                Next
            End Using
            ' Reaching this point means Connect and the query did not throw. Zero results is still
            ' reported as success.
            If Not success Then
                ' Connected to MSCluster namespace but no cluster object returned — still a success
                lblTestResult.Text = "✔ Connected to MSCluster namespace (no cluster object found)"
                lblTestResult.ForeColor = ColorTranslator.FromHtml("#FFB300")
                success = True
            End If
        Catch exMSCluster As Exception
            ' ---- Attempt 2: Fallback to root\cimv2 — verifies WMI port 135 reachability ----
            Try
                ' Any exception from the first attempt, whether in Connect or in the query, leads
                ' here. This attempt uses the same connection options against root\cimv2.
                Dim cimScope As New System.Management.ManagementScope(
                    "\\" & target & "\root\cimv2",
                    New ConnectionOptions() With {
                        .Impersonation = ImpersonationLevel.Impersonate,
                        .Authentication = AuthenticationLevel.PacketPrivacy,
                        .EnablePrivileges = True,
                        .Timeout = TimeSpan.FromSeconds(30)
                    })
                cimScope.Connect()
                Using cimSearcher As New ManagementObjectSearcher(cimScope, New ObjectQuery("SELECT Name FROM Win32_ComputerSystem"))
                    For Each computer As ManagementObject In cimSearcher.Get()
                        success = True
                        ' Math.Min keeps Substring in range. A 100-character message shows its
                        ' first 40 characters, while a 25-character message is shown whole instead
                        ' of throwing.
                        lblTestResult.Text = "✔ WMI reachable (MSCluster N/A: " & exMSCluster.Message.Substring(0, Math.Min(40, exMSCluster.Message.Length)) & ")"
                        lblTestResult.ForeColor = ColorTranslator.FromHtml("#FFB300")
                        Exit For
                    Next
                End Using
            Catch exCimv2 As Exception
                ' Both error messages are shown in full here, unlike the 40-character cut above.
                lblTestResult.Text = "✘ Cannot reach host. MSCluster: " & exMSCluster.Message & " | cimv2: " & exCimv2.Message
                lblTestResult.ForeColor = ColorTranslator.FromHtml("#FF4444")
            End Try
        End Try
    End Sub

    ' ---- Save / Cancel ----

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Invalid input returns early, before any database call, and the dialog stays open.
        If Not ValidateInputs() Then Return
        Try
            If EditClusterID = 0 Then
                ' Values are trimmed the same way in both branches, so new and edited rows are
                ' stored alike.
                DatabaseManager.InsertCluster(txtClusterName.Text.Trim(), txtFQDN.Text.Trim(), txtDescription.Text.Trim())
            Else
                DatabaseManager.ExecuteNonQuery(
                    "UPDATE Clusters SET ClusterName=@n, ClusterFQDN=@f, Description=@d WHERE ClusterID=@id",
                    New SqlClient.SqlParameter("@n", txtClusterName.Text.Trim()),
                    New SqlClient.SqlParameter("@f", txtFQDN.Text.Trim()),
                    New SqlClient.SqlParameter("@d", txtDescription.Text.Trim()),
                    New SqlClient.SqlParameter("@id", EditClusterID))
            End If
            ' DialogResult is set only after the write succeeds. If the write throws, the catch
            ' below keeps the dialog open with the input intact.
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            MsgBox("Error saving cluster: " & ex.Message, MsgBoxStyle.Critical, "Hyper-V This!")
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Setting Cancel lets the caller tell this close apart from a successful save.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Function ValidateInputs() As Boolean
        ' The name is checked before the FQDN, and focus moves to the first empty field.
        ' Whitespace-only text counts as empty, which matches the trimmed values that are saved.
        If String.IsNullOrWhiteSpace(txtClusterName.Text) Then
            MsgBox("Cluster name is required.", MsgBoxStyle.Exclamation)
            txtClusterName.Focus() : Return False
        End If
        If String.IsNullOrWhiteSpace(txtFQDN.Text) Then
            MsgBox("Cluster FQDN or hostname is required.", MsgBoxStyle.Exclamation)
            txtFQDN.Focus() : Return False
        End If
        Return True
    End Function
End Class
