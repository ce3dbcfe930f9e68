Imports AttachmentSavePro.AttachmentSaveProShared

''' <summary>The module as the engine joins it: identity and startup (M1), explorer open (M2), messages and shutdown (M10).</summary>
Public Class ModuleTests

    ''' <summary>
    ''' Startup alone, without an explorer, must already give the module its key, and that key is
    ''' the one stored in the AddInId setting. The version is read from the assembly that holds
    ''' CRules, so it follows whatever build is under test, and the user starts empty.
    ''' </summary>
    <Fact>
    Public Sub StartupStoresTheAddInIdAndReportsTheModule()
        Using host As New TestHost(openExplorer:=False)
            Assert.Equal("73", host.Module.Key)
            Assert.Equal("73", host.Setting("AddInId"))
            Assert.Equal("AttachmentSavePro", host.Module.RegistryName)
            Assert.Equal("Attachment Save Pro", host.Module.FriendlyName)
            Assert.Equal(GetType(CRules).Assembly.GetName().Version.ToString(), host.Module.Version)
            Assert.Equal("", host.Module.User)
        End Using
    End Sub

    ''' <summary>
    ''' Opening the explorer registers exactly buttons 1 and 3 and writes two toolbar rules, the
    ''' first for saving attachments and the second for saving emails. A mail that lands in Deleted
    ''' Items then produces a Done status on the engine queue.
    ''' </summary>
    <Fact>
    Public Sub ExplorerOpenAddsTheButtonsSubscribesDeletedItemsAndWritesTheToolbarRules()
        Using host As New TestHost()
            Assert.Equal({1, 3}, host.Engine.Buttons.Select(Function(b) b.Id))
            Dim rules As New CRules
            Assert.True(rules.Load())
            Assert.Equal(2, rules.Count())
            Assert.True(rules.Item(0).SaveOptionsSaveAttachmentsWanted)
            Assert.True(rules.Item(1).SaveOptionsSaveEmailsWanted)
            Assert.Equal({"Save Attachments (toolbar button)", "Save Emails (toolbar button)"}, {rules.Item(0).Tag, rules.Item(1).Tag})

            host.Deliver("Deleted Items", "Gone", "a@example.com")
            Assert.Contains(host.Engine.Messages, Function(m) m.StartsWith("EngineQueue: AttachmentSavePro; Status:Done;"))
        End Using
    End Sub

    <Fact>
    Public Sub MessagesAreAnsweredAndShutdownLetsGoOfTheEngine()
        Using host As New TestHost()
            Assert.Equal("noerror", host.Module.YSSendMessage("anything"))
            ' Shutdown must clear both shared references, the engine and the session of
            ' AttachmentSaveRoutines; this assert proves the engine was really held beforehand.
            Assert.Same(host.Engine, GlobalShared.m_engine)
            host.Engine.Shutdown()
            Assert.Null(GlobalShared.m_engine)
            Assert.Null(AttachmentSaveRoutines.m_rdoSession)
        End Using
    End Sub
End Class
