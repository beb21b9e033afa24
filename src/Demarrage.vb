''' <summary>
''' Start of the add-on: connects to the client with the connection string given on the command
''' line, installs its tables and menu, and receives the client's events until it shuts down.
''' </summary>
Module Demarrage

    <STAThread()>
    Sub Main(ByVal args() As String)
        Dim gui As New SAPbouiCOM.SboGuiApi
        gui.Connect(args(0))
        SBOapp = gui.GetApplication()
        SBOcomp = SBOapp.Company.GetDICompany()
        SBOforms = SBOapp.Forms
        AppPath = AppDomain.CurrentDomain.BaseDirectory
        MG2S_SBOClass.SBOTools.Application = SBOapp
        MG2S_SBOClass.SBOTools.Company = SBOcomp

        Dim addOn As New ImpressionAnalyse()
        ImpressionAnalyse.CheckInstall()
        addOn.InitMenu()
        AddHandler SBOapp.ItemEvent, AddressOf addOn.ItemEvents
        AddHandler SBOapp.MenuEvent, AddressOf addOn.MenuEvents
        AddHandler SBOapp.FormDataEvent, AddressOf addOn.FormDataEvents
        AddHandler SBOapp.AppEvent, Sub(pEventType As SAPbouiCOM.BoAppEventTypes)
                                        If pEventType = SAPbouiCOM.BoAppEventTypes.aet_ShutDown Then End
                                    End Sub
        System.Windows.Forms.Application.Run()
    End Sub

End Module
