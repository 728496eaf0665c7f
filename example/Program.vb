Imports System
Imports System.Windows
Imports Auftrag.Core

''' <summary>
''' The host's part, and no more: it makes the host's data source, plug-in manager and security
''' policy, and opens the order editor of Bereich 1 on a new order in a window.
''' </summary>
Module Program

    <STAThread>
    Sub Main()
        Dim ds As New TORTERIO.XMLStructure.TORTERIODataSource
        ISH.XMLStructure.XMLProject.ActiveProject = New ISH.XMLStructure.XMLProject
        ISH.XMLStructure.XMLProject.ActiveProject.DataSources.Add("FM", ds)
        Dim pluginManager As ISH.PlugInLib.PlugInManager = ISH.PlugInLib.PlugInManager.Instance
        Dim policy As New ISH.BLL.LROOE.LROOESecurityPolicy With {.GroupLevel = 100, .AllowWrite = True}
        Dim instanceId As Guid = Guid.NewGuid

        Dim viewModel As New AuftragEditViewModel(ds, pluginManager, policy, instanceId) With {
            .IsNewAuftrag = True, .CanEdit = True, .CanAdminEdit = policy.AllowWrite}
        Dim view As New AuftragEdit(ds, 1, instanceId, AuftragEdit.AuftragEditType.Auftrag)
        viewModel.AuftragEdit = view

        ' The host hands a new order as an accepted row with no ID.
        Dim auftraege = ISH.BLL.FMAuftragsverwaltung.GetAuftraege(ds, "-1", False, "", "", False, Nothing)
        Dim auftrag = auftraege.Rows.Add()
        auftrag("Bereich") = 1
        auftrag("StatusNum") = 10
        auftrag("Kurztitel") = "Neuer Auftrag"
        auftrag("Beginndatum") = Date.Today
        auftrag("Kategorie") = 1
        auftraege.AcceptChanges()
        viewModel.Auftrag2Edit = auftraege.DefaultView(0)
        view.DataContext = viewModel

        Dim window As New Window With {.Title = "Auftrag", .Content = view, .Width = 900, .Height = 600}
        AddHandler viewModel.Closed, Sub() window.Close()
        AddHandler window.Closing, Sub(s, e) pluginManager.RequestApplicationExit(New Forms.FormClosingEventArgs(Forms.CloseReason.UserClosing, False))
        Dim app As New Application
        app.Run(window)
    End Sub

End Module
