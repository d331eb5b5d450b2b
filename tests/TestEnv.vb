Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared test plumbing: the stand-in database, private handlers and message boxes.
''' </summary>
Public Module TestEnv

    ''' <summary>The SQL Server stand-in that tests/run.sh starts.</summary>
    Public ReadOnly Property ConnectionString As String
        Get
            Return If(Environment.GetEnvironmentVariable("HYPERV_SQL"),
                      "Server=127.0.0.1,14330;Database=HyperVThis;User Id=sa;Password=test;")
        End Get
    End Property

    ''' <summary>The program's My.Settings.</summary>
    Friend ReadOnly Property AppSettings As HyperVThis11.My.MySettings
        Get
            Return HyperVThis11.My.MySettings.Default
        End Get
    End Property

    ''' <summary>Points the program at the stand-in and empties every table.</summary>
    Public Sub ResetDatabase()
        DatabaseManager.SaveConnectionString(ConnectionString)
        For Each t In {"RCAFindings", "NodeMetricsHistory", "AlertLog", "CSVVolumes", "VMMovementLog",
                       "VirtualMachines", "Nodes", "Clusters"}
            DatabaseManager.ExecuteNonQuery("DELETE FROM " & t)
        Next
        DatabaseManager.SaveSetting("PollIntervalSeconds", "30")
    End Sub

    ''' <summary>Points the WMI stand-in at a fresh copy of the example lab; returns its path.</summary>
    Public Function UseLabCopy() As String
        Dim lab = Path.Combine(Path.GetTempPath(), "hyperv-lab-" & Guid.NewGuid().ToString("N") & ".xml")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "lab.xml"), lab)
        Environment.SetEnvironmentVariable("HYPERV_LAB", lab)
        Return lab
    End Function

    ''' <summary>The lab copy that LabCluster made.</summary>
    Public Property LabPath As String

    ''' <summary>A fresh database holding the example lab's cluster HVLAB, polled once; returns its ID.</summary>
    Public Function LabCluster() As Integer
        ResetDatabase()
        frmMain.SelectedClusterID = 0
        LabPath = UseLabCopy()
        Dim c = DatabaseManager.InsertCluster("HVLAB", "hvlab.lab.local", "")
        Poll()
        Return c
    End Function

    Public Sub Poll()
        Call New PollingEngine().PollAllClusters()
    End Sub

    ''' <summary>Changes the lab file, as what happens on the cluster would.</summary>
    Public Sub EditLab(change As Action(Of XElement))
        Dim x = XElement.Load(LabPath)
        change(x)
        x.Save(LabPath)
    End Sub

    ''' <summary>Moves a VM to another node of the lab, as the cluster would.</summary>
    Public Sub MoveVM(lab As XElement, vm As String, node As String)
        Dim v = lab...<VM>.Single(Function(e) e.@Name = vm)
        v.Remove()
        lab...<Node>.Single(Function(n) n.@Name = node).Add(v)
    End Sub

    ''' <summary>Calls a (private) method of obj by name.</summary>
    Public Function CallPrivate(obj As Object, name As String, ParamArray args() As Object) As Object
        Dim m = obj.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.Static Or
                                        BindingFlags.Public Or BindingFlags.NonPublic)
        Try
            Return m.Invoke(obj, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Clicks a control's Click handler as the user would, by the handler's name.</summary>
    Public Sub Click(form As Object, handler As String)
        CallPrivate(form, handler, form, EventArgs.Empty)
    End Sub

    ''' <summary>A control (or any member) of a form by its name.</summary>
    Public Function Ctl(Of T)(obj As Object, name As String) As T
        Const flags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
        Dim tp = obj.GetType()
        While tp IsNot Nothing
            Dim p = tp.GetProperty(name, flags)
            If p IsNot Nothing Then Return CType(p.GetValue(obj), T)
            Dim f = tp.GetField(name, flags)
            If f IsNot Nothing Then Return CType(f.GetValue(obj), T)
            tp = tp.BaseType
        End While
        Throw New ArgumentException("No member " & name)
    End Function

    ''' <summary>
    ''' Runs action while answering every message box it raises (Cancel unless told); returns their
    ''' texts. Other modal forms are handed to onDialog once (which must close them).
    ''' </summary>
    Public Function Dialogs(action As Action, Optional onDialog As Action(Of Form) = Nothing,
                            Optional answer As DialogResult = DialogResult.Cancel) As List(Of String)
        Dim texts As New List(Of String)
        Dim seen As New HashSet(Of Form)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                    If f.GetType().Name = "MessageBoxForm" Then
                        texts.Add(MessageText(f))
                        f.DialogResult = answer
                    ElseIf f.Modal AndAlso seen.Add(f) AndAlso onDialog IsNot Nothing Then
                        onDialog(f)
                    End If
                Next
            End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
        Return texts
    End Function

    Private Function MessageText(f As Form) As String
        For Each fi In f.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic)
            If fi.FieldType Is GetType(String) AndAlso fi.Name.Contains("text") Then
                Return CStr(fi.GetValue(f))
            End If
        Next
        Return f.Text
    End Function

    Private _main As frmMain

    ''' <summary>The frmMain that hosts the page OpenPage opened last.</summary>
    Public ReadOnly Property Host As frmMain
        Get
            Return _main
        End Get
    End Property

    ''' <summary>
    ''' Opens a page the way the sidebar does, in a shown frmMain. Tests begin behind the licence
    ''' check: frmMain's own start (splash, licence, polling) is skipped, not passed.
    ''' </summary>
    Public Function OpenPage(tag As String) As Form
        If _main IsNot Nothing Then _main.Dispose()
        _main = New frmMain()
        GetType(frmMain).GetField("_loadStarted", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(_main, True)
        _main.Show()
        _main.NavigateTo(tag)
        Application.DoEvents()
        Return Ctl(Of Panel)(_main, "pnlContent").Controls.OfType(Of Form)().FirstOrDefault()
    End Function

End Module
