Imports Login_Settings

Public Class IntelligentFormsTests

    Private Shared Sub Fill(ByVal f As frmIntelligentForms)
        Ctl(Of TextBox)(f, "txtDBServer").Text = "127.0.0.1,1"
        Ctl(Of TextBox)(f, "txtCPDB").Text = "Albezo"
        Ctl(Of TextBox)(f, "txtCPUserId").Text = "cpuser"
        Ctl(Of TextBox)(f, "txtCPPassword").Text = "secret"
        Ctl(Of TextBox)(f, "txtInfinitiDB").Text = "Infiniti"
        Ctl(Of TextBox)(f, "txtInfinitiUserId").Text = "ifuser"
        Ctl(Of TextBox)(f, "txtInfinitiPassword").Text = "secret"
    End Sub

    <Fact>
    Public Sub OpensFromTheSettingsListAndTestsBeforeSaving()
        Using drv As New ModalDriver
            ' The handler is registered before the form exists: selecting INTELLIGENT_FORMS opens
            ' frmIntelligentForms modally, and the handler runs from the message loop so the
            ' driver can answer its message boxes; Finally closes the form even if a click throws.
            drv.Handle(Of frmIntelligentForms)(
                Sub(f)
                    Try
                        Fill(f)
                        ' The failed Test leaves the form untested, so the following Save only
                        ' asks for a test.
                        Ctl(Of Button)(f, "cmdTestConnection").PerformClick()
                        Ctl(Of Button)(f, "cmdSave").PerformClick()
                    Finally
                        Ctl(Of Button)(f, "cmdClose").PerformClick()
                    End Try
                End Sub)
            Using frm As New frmMain
                frm.Show()
                Application.DoEvents()
                Ctl(Of ComboBox)(frm, "cbSettings").SelectedValue = "INTELLIGENT_FORMS"
            End Using
            ' The messages are counted after frmMain is disposed, so only the two from the
            ' Intelligent Forms dialog are expected.
            Assert.Equal(2, drv.Messages.Count)
            Assert.StartsWith("Connection Error! Infiniti " & vbCrLf & "Verify the connection string is correct.", drv.Messages(0))
            Assert.Equal("Please test connection first ", drv.Messages(1))
        End Using
    End Sub

    <Fact>
    Public Sub EmptyFieldsAreRefusedInTwoStages()
        Using drv As New ModalDriver
            Using f As New frmIntelligentForms
                f.Show()
                Fill(f)
                ' A single space counts as empty, so Test is refused before any connection is
                ' tried.
                Ctl(Of TextBox)(f, "txtInfinitiPassword").Text = " "
                Ctl(Of Button)(f, "cmdTestConnection").PerformClick()
                ' Refilling restores the password; Save then passes the tested check and stops at
                ' the first empty URL field.
                Fill(f)
                SetField(f, "_connectionTested", True)   ' as after a passed Test Connection
                Ctl(Of Button)(f, "cmdSave").PerformClick()
                ' Each click reports one missing field, the first one it finds.
                Assert.Equal({"Infinit password is required", "Old Albezo API URL is required"}, drv.Messages)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SaveUpdatesTheInfinitiDatabaseInOneTransaction()
        Using drv As New ModalDriver
            Using f As New frmIntelligentForms
                f.Show()
                Fill(f)
                ' With every URL and old-connection field filled, Save gets past validation to the
                ' database update, which cannot reach the server and rolls back.
                Ctl(Of TextBox)(f, "txtOldWSAPIURL").Text = "http://old/BrareLia"
                Ctl(Of TextBox)(f, "txtNewWSAPIURL").Text = "http://new"
                Ctl(Of TextBox)(f, "txtOldDBServer").Text = "OLDSQL"
                Ctl(Of TextBox)(f, "txtOldCPDB").Text = "AlbezoOld"
                Ctl(Of TextBox)(f, "txtOldCPUserId").Text = "olduser"
                Ctl(Of TextBox)(f, "txtOldCPPassword").Text = "oldsecret"
                Ctl(Of TextBox)(f, "txtOldInfinitiURL").Text = "http://old"
                Ctl(Of TextBox)(f, "txtNewInfinitiURL").Text = "http://new/Infiniti"
                SetField(f, "_connectionTested", True)
                Ctl(Of Button)(f, "cmdSave").PerformClick()
                Assert.Single(drv.Messages)
                Assert.StartsWith("Error updating Infiniti.  Changes have been rolled back ", drv.Messages(0))
            End Using
        End Using
    End Sub

End Class
