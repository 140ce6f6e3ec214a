Imports GeneExpert.BusinessLogicLayer.SystemObjects
Imports Xunit

''' <summary>
''' Result messages sent by the test analyser to the running form, and the rows they file. Sample IDs
''' are sent as is; Belriza isolates, comments and Faeces rows carry them plus MICROOFFSET.
''' </summary>
Public Class FilingTests
    ''' <summary>
    ''' Filed sample IDs are the sent ID plus this: the message for 20001 is looked up under
    ''' 200000020001, which a Double holds exactly.
    ''' </summary>
    Private Const Offset As Double = 200000000000

    ''' <summary>
    ''' All the messages of one call go through the same analyser in the order given, so a later
    ''' message meets the rows the earlier ones filed.
    ''' </summary>
    Private Shared Sub Send(ParamArray messages As String())
        WithAnalyser(Sub(form, analyser)
            For Each message In messages
                analyser.SendMessage(message)
            Next
        End Sub)
    End Sub

    <Fact>
    Public Sub AnInvalidResultFilesNothingButTheFailedCommentForSarsCoV2()
        ' INVALID for SARS-CoV-2 files the failure comment but no isolate; Error for MRSA files
        ' neither an isolate nor a comment.
        Send(ResultMessage("20001", "SARS-CoV-2", "SARS-CoV-2", "INVALID"), ResultMessage("20002", "MRSA", "MRSA", "Error"))
        Assert.Empty(IsolatesOf(Offset + 20001))
        Assert.Equal("Test failed, please resend.", CommentOf(Offset + 20001, "MicroCS"))
        Assert.Empty(IsolatesOf(Offset + 20002))
        Assert.Null(CommentOf(Offset + 20002, "MicroCS"))
    End Sub

    <Fact>
    Public Sub MrsaDetectedOrNot()
        Send(ResultMessage("20011", "MRSA", "MRSA", "DETECTED"), ResultMessage("20012", "MRSA", "MRSA", "NEGATIVE"))
        ' Each expected isolate reads the organism text, a bar, then the qualifier; MRSA rows
        ' carry an empty qualifier.
        Assert.Equal({"MRSA DNA detected|"}, IsolatesOf(Offset + 20011))
        Assert.Equal({"MRSA DNA not detected|"}, IsolatesOf(Offset + 20012))
    End Sub

    <Fact>
    Public Sub SarsCoV2EachOutcomeWithQualifierAndCommentsOnce()
        Dim positive = ResultMessage("20021", "SARS-CoV-2", "SARS-CoV-2", "POSITIVE")
        ' The positive message is sent twice, yet one isolate and one comment of each kind are
        ' expected, so a repeat must not add rows or append its comment again; PRESUMPTIVE POS
        ' files the presumptive isolate.
        Send(positive, positive, ResultMessage("20022", "SARS-CoV-2", "SARS-CoV-2", "PRESUMPTIVE POS"),
             ResultMessage("20023", "SARS-CoV-2", "SARS-CoV-2", "NEGATIVE"))
        Assert.Equal({"SARS-CoV-2 RNA detected|Detected"}, IsolatesOf(Offset + 20021))
        Assert.Equal("SARS-CoV-2 RNA detected.", CommentOf(Offset + 20021, "MicroCS"))
        Assert.Equal("Isolate the patient.", CommentOf(Offset + 20021, "MicroConsultant"))
        Assert.Equal({"SARS-CoV-2 presumptive|Presumptive"}, IsolatesOf(Offset + 20022))
        Assert.Equal("SARS-CoV-2 presumptive positive.", CommentOf(Offset + 20022, "MicroCS"))
        Assert.Equal("Repeat sample advised.", CommentOf(Offset + 20022, "MicroConsultant"))
        Assert.Equal({"SARS-CoV-2 RNA not detected|Not detected"}, IsolatesOf(Offset + 20023))
        Assert.Equal("SARS-CoV-2 RNA not detected.", CommentOf(Offset + 20023, "MicroCS"))
        Assert.Equal("No action needed.", CommentOf(Offset + 20023, "MicroConsultant"))
    End Sub

    <Fact>
    Public Sub AnotherCommentIsAppendedToTheSamplesObservation()
        Send(ResultMessage("20026", "SARS-CoV-2", "SARS-CoV-2", "INVALID"), ResultMessage("20026", "SARS-CoV-2", "SARS-CoV-2", "NEGATIVE"))
        ' A second outcome for the same sample is appended to the existing MicroCS comment after
        ' one space, in the order the messages arrived.
        Assert.Equal("Test failed, please resend. SARS-CoV-2 RNA not detected.", CommentOf(Offset + 20026, "MicroCS"))
    End Sub

    <Fact>
    Public Sub SarsCoV2PlusFilesEachVirusAndThePlusComments()
        Send(ResultMessage("20031", "SARS-CoV-2 PLUS", "SARS-CoV-2", "POSITIVE", "FLUA", "POSITIVE", "FLUB", "NEGATIVE", "RSV", "NEGATIVE"),
             ResultMessage("20032", "SARS-CoV-2 PLUS", "SARS-CoV-2", "NEGATIVE", "FLUA", "NEGATIVE", "FLUB", "NEGATIVE", "RSV", "NEGATIVE"))
        ' The PLUS panel files one isolate per analyte in the order they stand in the message,
        ' each qualifier ending in (PLUS); with SARS-CoV-2 and FLUA positive the detected pair of
        ' comments is expected, with all four negative the other pair.
        Assert.Equal({"SARS-CoV-2 RNA detected|Detected (PLUS)", "Influenza A detected|Detected (PLUS)",
                      "Influenza B not detected|Not detected (PLUS)", "RSV not detected|Not detected (PLUS)"}, IsolatesOf(Offset + 20031))
        Assert.Equal("Respiratory virus detected.", CommentOf(Offset + 20031, "MicroCS"))
        Assert.Equal("Review infection control.", CommentOf(Offset + 20031, "MicroConsultant"))
        Assert.Equal({"SARS-CoV-2 RNA not detected|Not detected (PLUS)", "Influenza A not detected|Not detected (PLUS)",
                      "Influenza B not detected|Not detected (PLUS)", "RSV not detected|Not detected (PLUS)"}, IsolatesOf(Offset + 20032))
        Assert.Equal("No respiratory virus detected.", CommentOf(Offset + 20032, "MicroCS"))
        Assert.Equal("No isolation needed.", CommentOf(Offset + 20032, "MicroConsultant"))
    End Sub

    <Fact>
    Public Sub ScreensFileTheOrganismOfEachOutcome()
        Send(ResultMessage("20041", "CPE Screen", "KPC", "DETECTED"), ResultMessage("20042", "CPE Screen", "KPC", "NOT DETECTED"),
             ResultMessage("20043", "Flu Screen", "FLUA", "NEGATIVE", "FLUB", "POS", "RSV", "NEGATIVE"),
             ResultMessage("20044", "Flu Screen", "FLUA", "NEGATIVE", "FLUB", "NEGATIVE", "RSV", "NEGATIVE"),
             ResultMessage("20045", "Norovirus", "NG1", "DETECTED", "NG2", "NOT DETECTED"),
             ResultMessage("20046", "Norovirus", "NG1", "DETECTED", "NG2", "DETECTED"),
             ResultMessage("20047", "VRE Screen", "vanA", "NOT DETECTED", "vanB", "DETECTED"),
             ResultMessage("20048", "VRE Screen", "vanA", "DETECTED", "vanB", "NOT DETECTED"))
        ' POS counts as detected for FLUB, NG1 and NG2 both detected give the combined Norovirus
        ' text, and each CPE, Norovirus and VRE sample files a single isolate.
        Assert.Equal({"CPE gene detected|"}, IsolatesOf(Offset + 20041))
        Assert.Equal({"CPE not detected|"}, IsolatesOf(Offset + 20042))
        Assert.Equal({"Influenza A not detected|", "Influenza B detected|", "RSV not detected|"}, IsolatesOf(Offset + 20043))
        Assert.Equal({"Influenza A not detected|", "Influenza B not detected|", "RSV not detected|"}, IsolatesOf(Offset + 20044))
        Assert.Equal({"Norovirus GI detected|"}, IsolatesOf(Offset + 20045))
        Assert.Equal({"Norovirus GI and GII detected|"}, IsolatesOf(Offset + 20046))
        Assert.Equal({"VRE not detected|"}, IsolatesOf(Offset + 20047))
        Assert.Equal({"vanA VRE detected|"}, IsolatesOf(Offset + 20048))
    End Sub

    <Fact>
    Public Sub CDiffScreenAddsThenUpdatesTheFaecesPcrRow()
        ' PCR holds the text, the outcome and the short code joined by bars, and PCRDetail the
        ' ribotype text.
        Send(ResultMessage("20051", "C.diff Screen", "TCD", "POSITIVE", "027", "POSITIVE"))
        Dim faeces As New Faeces
        Assert.True(faeces.GetFaeces(Offset + 20051))
        Assert.Equal("Toxin gene detected|Positive|POS", faeces.PCR)
        Assert.Equal("Ribotype 027 detected", faeces.PCRDetail)
        ' Resending for the same sample updates that row: exactly one Faeces row is expected for
        ' it afterwards, and the reused object is reloaded to read the new values.
        Send(ResultMessage("20051", "C.diff Screen", "TCD", "NEGATIVE", "027", "NEGATIVE"))
        Assert.Single(Faeces.GetFaecesList().Cast(Of Faeces)(), Function(f) f.SampleID = Offset + 20051)
        Assert.True(faeces.GetFaeces(Offset + 20051))
        Assert.Equal("Toxin gene not detected|Negative|NEG", faeces.PCR)
        Assert.Equal("Not applicable", faeces.PCRDetail)
        ' BT positive in place of 027 gives the non-027 detail.
        Send(ResultMessage("20052", "C.diff Screen", "TCD", "POSITIVE", "BT", "POSITIVE"))
        Assert.True(faeces.GetFaeces(Offset + 20052))
        Assert.Equal("Non-027 ribotype", faeces.PCRDetail)
    End Sub

    <Fact>
    Public Sub OtherSitesReplaceTheOrganismsIsolateInTheFirstFreeSlot()
        Send(ResultMessage("20061", "MRSA", "MRSA", "POSITIVE"), ResultMessage("20061", "CPE Screen", "KPC", "DETECTED"),
             ResultMessage("20061", "MRSA", "MRSA", "NEGATIVE"), ResultMessage("20061", "MRSA", "MRSA", "NEGATIVE"))
        ' Nothing is filed under the bare ID; the second identical NEGATIVE adds no fourth isolate
        ' and the earlier detected row stays first, so three isolates are expected in arrival
        ' order.
        Assert.Empty(IsolatesOf(20061))
        Assert.Equal({"MRSA DNA detected|", "CPE gene detected|", "MRSA DNA not detected|"}, IsolatesOf(Offset + 20061))
    End Sub

    <Fact>
    Public Sub CalritoKeepsTheSentIdAndReplacesOnlyBeforeMicroValidation()
        Dim positive = ResultMessage("20071", "SARS-CoV-2", "SARS-CoV-2", "POSITIVE")
        Dim form = OpenForm()
        ' SiteName is saved here and put back in Finally, so the other tests keep running as the
        ' site they started with even when an assertion fails.
        Dim site = SiteName
        Try
            SiteName = "CALRITO"
            Using analyser As New TestAnalyser(15001)
                analyser.SendMessage(positive)
                ' At CALRITO the isolate is filed under the sent ID itself while the comment still
                ' carries the offset.
                Assert.Equal({"SARS-CoV-2 RNA detected|Detected"}, IsolatesOf(20071))
                Assert.Equal("SARS-CoV-2 RNA detected.", CommentOf(Offset + 20071, "MicroCS"))
                ' MarkIsolate sets the qualifier to old; a resend before validation brings back
                ' Detected, which shows the row was replaced.
                MarkIsolate(20071)
                analyser.SendMessage(positive)
                Assert.Equal({"SARS-CoV-2 RNA detected|Detected"}, IsolatesOf(20071))
                ' A valid PrintValidLog row for department M stands for validation, after which
                ' the resend must leave the old qualifier untouched.
                Dim log As New PrintValidLog With {.SampleID = 20071, .Department = "M", .Valid = 1}
                Assert.True(log.Save(PrintValidLog.ESaveAction.ESaveActionAdd))
                MarkIsolate(20071)
                analyser.SendMessage(positive)
                Assert.Equal({"SARS-CoV-2 RNA detected|old"}, IsolatesOf(20071))
            End Using
        Finally
            SiteName = site
            CloseForm(form)
        End Try
        ' Checked after the site is restored: no isolate was filed under the offset ID during the
        ' CALRITO run.
        Assert.Empty(IsolatesOf(Offset + 20071))
    End Sub

    ''' <summary>
    ''' Loads isolate 1 of the sample and saves it with qualifier old, so a later assertion can tell
    ''' whether a resend rewrote that row.
    ''' </summary>
    Private Shared Sub MarkIsolate(sampleId As Double)
        Dim isolate As New Isolate
        Assert.True(isolate.GetIsolate(sampleId, 1))
        isolate.Qualifier = "old"
        Assert.True(isolate.Save(Isolate.ESaveAction.ESaveActionUpdate))
    End Sub

    <Fact>
    Public Sub FilingUnderAnotherLanguageStoresTheIsolateAndComments()
        ' Filing runs under de-DE, where numbers and dates format differently, and must still
        ' store the same isolate and comment texts.
        InCulture("de-DE", Sub() Send(ResultMessage("20081", "SARS-CoV-2", "SARS-CoV-2", "POSITIVE")))
        Assert.Equal({"SARS-CoV-2 RNA detected|Detected"}, IsolatesOf(Offset + 20081))
        Assert.Equal("SARS-CoV-2 RNA detected.", CommentOf(Offset + 20081, "MicroCS"))
    End Sub

    <Fact>
    Public Sub GetFirstFreeIsolateNumberGivesTheFirstFreeSlotThenTheNumberAfterTheFour()
        CloseForm(OpenForm())
        ' With no isolate for 30001 the first free number is 1; with 1, 2 and 4 saved it is 3, the
        ' gap; once 3 fills the gap it is 5, one past the highest.
        Assert.Equal(1, IsolateBelriza.GetFirstFreeIsolateNumber("30001"))
        Dim add = Sub(number As Integer)
                      ' Saved with SampleID 30001 and no offset, while the lookup takes the ID as
                      ' the string "30001".
                      Dim isolate As New IsolateBelriza With {.SampleID = 30001, .IsolateNumber = number, .OrganismName = "Organism " & number, .RecordDateTime = Now}
                      Assert.True(isolate.Save(IsolateBelriza.ESaveAction.ESaveActionAdd))
                  End Sub
        For Each number In {1, 2, 4}
            add(number)
        Next
        Assert.Equal(3, IsolateBelriza.GetFirstFreeIsolateNumber("30001"))
        add(3)
        Assert.Equal(5, IsolateBelriza.GetFirstFreeIsolateNumber("30001"))
    End Sub

    <Fact>
    Public Sub IsolateBelrizaReadsTheIsolatesItSaved()
        Send(ResultMessage("20101", "MRSA", "MRSA", "POSITIVE"))
        Dim stored As New IsolateBelriza
        ' The saved isolate must be found both by its organism text and by isolate number 1, and
        ' appear exactly once in the full list.
        Assert.True(stored.GetIsolateBelriza(Offset + 20101, "MRSA DNA detected"))
        Assert.True(stored.GetIsolateBelriza(Offset + 20101, 1))
        Assert.True(IsolateBelriza.IsolateBelrizaExists(Offset + 20101, 1))
        Assert.Single(IsolateBelriza.GetIsolateBelrizaList().Cast(Of IsolateBelriza)(), Function(i) i.SampleID = Offset + 20101)
    End Sub

    <Fact>
    Public Sub OrganismLookupsReadTheTableTheOrganismsAreIn()
        CloseForm(OpenForm())
        Assert.True(Organism.OrganismExists("COVP"))
        Assert.Contains(Organism.GetOrganismList().Cast(Of Organism)(), Function(o) o.Code = "COVP")
    End Sub

    <Fact>
    Public Sub LookupsCloseTheirReadersWhetherTheyFindARowOrNot()
        Send(ResultMessage("20111", "SARS-CoV-2", "SARS-CoV-2", "POSITIVE"), ResultMessage("20111", "C.diff Screen", "TCD", "POSITIVE"))
        ' A print-valid row is added so PrintValidLogExists has something to find for the existing
        ' sample.
        Dim log As New PrintValidLog With {.SampleID = Offset + 20111, .Department = "M"}
        Assert.True(log.Save(PrintValidLog.ESaveAction.ESaveActionAdd))
        ' Each lookup is called once for rows that exist and once for rows that do not, with
        ' sample 1 and codes ending in none as the misses; the open-reader count must match
        ' afterwards, so a reader left open on either path shows up.
        Dim before = OpenReaders()
        For Each found In {True, False}
            Dim sample = If(found, Offset + 20111, 1)
            Dim code = If(found, "", "none")
            Assert.Equal(found, Faeces.FaecesExists(sample))
            Assert.Equal(found, Isolate.IsolateExists(sample, 1))
            Assert.Equal(found, Isolate.IsolateExists(sample, "SARS-CoV-2 RNA detected"))
            Assert.Equal(found, IsolateBelriza.IsolateBelrizaExists(sample, 1))
            ' With isolate 1 present the next free number is 2, and 1 when the sample has none.
            Assert.Equal(If(found, 2, 1), IsolateBelriza.GetFirstFreeIsolateNumber(sample.ToString()))
            Assert.Equal(found, Observation.ObservationExists(sample, "MicroCS"))
            Assert.Equal(found, PrintValidLog.PrintValidLogExists(sample, "M"))
            Assert.Equal(found, AnalyserTestCodeMapping.AnalyserTestCodeMappingExists("COV2POS" & code))
            Assert.Equal(found, GetAnalyserCode("COVP" & code, "GeneExpert") <> "")
            ' A code with no mapping comes back unchanged, so the miss returns its own input.
            Assert.Equal(If(found, "COVP", "COV2POSnone"), GetNetAcquireCode("COV2POS" & code, "Micro"))
            Assert.Equal(found, ItemExistsInTheList("MRSA" & code, "GeneXpertProfileMRSA"))
            Assert.Equal(found, List.ListExists("MRSA" & code, "GeneXpertProfileMRSA"))
            Assert.Equal(found, List.ListExistByName("INVALID" & code, "MicroResultsInvalid"))
            Assert.Equal(found, Organism.OrganismExists("COVP" & code))
        Next
        Assert.Equal(before, OpenReaders())
    End Sub
End Class
