' Stands in for Hyper-V's console viewer vmconnect.exe, started by frmVMList as
' vmconnect.exe <node> "<VM name>" -G {<GUID>}: a window naming the VM, its host and its GUID.
Module Program
    Sub Main(args As String())
        Dim g = Array.IndexOf(args, "-G")
        If args.Length < 2 OrElse g < 0 OrElse g + 1 >= args.Length Then
            MessageBox.Show("Usage: vmconnect <server> <VM name> -G <GUID>", "Virtual Machine Connection") : Return
        End If
        Dim guid = args(g + 1).Trim("{"c, "}"c)
        Dim f As New Form With {.Text = $"{args(1)} on {args(0)} - Virtual Machine Connection", .Size = New Size(640, 480), .BackColor = Color.Black}
        f.Controls.Add(New Label With {.Dock = DockStyle.Fill, .ForeColor = Color.White, .TextAlign = ContentAlignment.MiddleCenter,
            .Text = $"Virtual machine: {args(1)}{vbLf}Host: {args(0)}{vbLf}GUID: {guid}"})
        Application.Run(f)
    End Sub
End Module
