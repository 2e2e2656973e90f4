Module Program

    ' The program's shared log (002_Logn), under the name that frmMain uses.
    Public ReadOnly Property Log As Log_n.AvesLog
        Get
            Return Log_n.AvesLogInstance_c.gLog
        End Get
    End Property

    Sub Main()
        Log.logInit()
        Application.Run(New frmMain())
        Log.Close()
    End Sub

End Module
