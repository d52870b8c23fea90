''' <summary>
''' Starts the tray by running the status window as the main form until it closes.
''' </summary>
Module Program

    <STAThread>
    Sub Main()
        Application.Run(New Dornetor.DataLoader.StatusPopup())
    End Sub

End Module
