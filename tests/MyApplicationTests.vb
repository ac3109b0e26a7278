''' <summary>
''' Runs the application on its own STA thread, closes its main form at the first idle moment, and
''' checks that Run returns within a minute and that My.Settings is saved exactly once after
''' shutdown starts. The Idle handler closeMainForm ends the message loop, while the Shutdown
''' handler starts counting SettingsSaving events.
''' </summary>
Public Class MyApplicationTests
    <Fact>
    Public Sub RunShowsTheMainFormAndSavesSettingsOnceOnExit()
        Dim saves = 0, returned = False
        Dim closeMainForm As EventHandler = Sub()
                                                ' Unhooks itself first so that later Idle events do
                                                ' not try to close the form again.
                                                RemoveHandler Application.Idle, closeMainForm
                                                Global.My.MyProject.Application.ApplicationContext.MainForm.Close()
                                            End Sub
        Dim run As New Thread(Sub()
                                  ' Counts saves from Shutdown on, so that the program itself reads My.Settings first.
                                  AddHandler Global.My.MyProject.Application.Shutdown, Sub() AddHandler Global.My.Settings.SettingsSaving, Sub() saves += 1
                                  AddHandler Application.Idle, closeMainForm
                                  Global.My.MyProject.Application.Run(New String() {})
                                  returned = True
                              End Sub)
        run.SetApartmentState(ApartmentState.STA)
        run.Start()
        Assert.True(run.Join(60000))
        Assert.True(returned)
        Assert.Equal(1, saves)
    End Sub
End Class
