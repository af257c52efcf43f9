using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using AEZip;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Adaptions;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using AuditData.DatastoreItems.Contents;
using AuditData.Handler.JumpPoints;
using AuditData.Merge;
using AuditData.Merge.Series;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;
using AuditHandler;
using AuditHandler.Archive;
using AuditHandler.CopyPaste;
using AuditHandler.Search;
using auditDAO.Records;
using dorlaVik;
using Xunit;

// Containers share static state (zip engine, key registry, licences): one test after another.
[CollectionDefinition("Container", DisableParallelization = true)]
public class ContainerCollection { }

[Collection("Container")]
public class ContainerTests : IDisposable
{
    private readonly string _Dir = Path.Combine(Path.GetTempPath(), "audithandler-" + Guid.NewGuid().ToString("N"));

    public ContainerTests()
    {
        Behind.ChecksPassed();
        Directory.CreateDirectory(_Dir);
    }

    public void Dispose()
    {
        ContainerStructure.ZipImplementation = ContainerStructure.ZipImplementations.ProDotNetZip;
        Directory.Delete(_Dir, true);
    }

    private static T Add<T>(Container poC, BaseBranchNode poParent, Type poItemType, string psName) where T : BaseNode
    {
        BaseItem loItem = poC.DatastoreHandler.CreateNewItem(poItemType);
        loItem.Name = psName;
        loItem.Text = psName;
        T loNode = (T)loItem.CreateNewDeclarationNode();
        poParent.AddNode(loNode);
        return loNode;
    }

    private static void SetValue(BaseClassVariableItem poItem, object poValue)
    {
        poItem.Assignment = new ClassVariableAssignment { Value = poValue };
        poItem.ValueModifyDateTime = new DateTime(2024, 3, 1);
        poItem.ValueModifyWinLogin = "pruefer";
    }

    /// <summary>
    /// A new template as the editor creates it: class "Firma" with a revenue (250, formatted), a date without
    /// format and a name with a number format, and a chapter whose paragraph shows the revenue.
    /// </summary>
    private static Container NewContainer()
    {
        var loC = new Container();
        loC.CreateContainer("1.0.0");
        ClassNode loCompany = Add<ClassNode>(loC, loC.ClasstreeHandler.RootNode, typeof(ClassItem), "Firma");
        NumericVariableNode loRevenue = Add<NumericVariableNode>(loC, loCompany, typeof(NumericVariableItem), "Umsatz");
        loRevenue.ValueFormat = "#,##0.00 €";
        SetValue(loRevenue.Item, 250m);
        Add<DateTimeVariableNode>(loC, loCompany, typeof(DateTimeVariableItem), "Stichtag");
        Add<StringVariableNode>(loC, loCompany, typeof(StringVariableItem), "Name").ValueFormat = "0.00";
        ChapterNode loChapter = Add<ChapterNode>(loC, loC.DocumentTreeHandler.RootNode, typeof(ChapterItem), "Ergebnis");
        ParagraphNode loParagraph = Add<ParagraphNode>(loC, loChapter, typeof(ParagraphItem), "Absatz");
        loParagraph.AddNode(loRevenue.Item.CreateNewReferenceNode());
        return loC;
    }

    private string Save(Container poC, string psName, bool pbRefreshMetaData = true)
    {
        string lsFile = Path.Combine(_Dir, psName);
        poC.SaveContainerAs(false, lsFile, null, true, pbRefreshMetaData, false);
        return lsFile;
    }

    private static Container Load(string psFile)
    {
        var loC = new Container();
        loC.LoadContainer(false, psFile, true);
        return loC;
    }

    private static BaseClassVariableItem Variable(Container poC, string psName)
    {
        return poC.DatastoreHandler.GetItems<BaseClassVariableItem>().Single(i => i.Name == psName);
    }

    [Theory]
    [InlineData(ContainerStructure.ZipImplementations.ProDotNetZip)]
    [InlineData(ContainerStructure.ZipImplementations.SharpZipLib)]
    public void Container_is_created_saved_and_loaded_again(ContainerStructure.ZipImplementations peZip)
    {
        ContainerStructure.ZipImplementation = peZip;
        Container loNew = NewContainer();
        loNew.TemplateRecord.Name = "Jahresabschluss";
        string lsFile = Save(loNew, "neu.audit");

        Container loLoaded = Load(lsFile);
        Assert.Equal(lsFile, loLoaded.CurrentContainerFilename);
        Assert.False(loLoaded.IsContainerDirty());
        Assert.Equal(StructureVersionConverter.LatestVersion, loLoaded.MetaData.StructureVersion);
        Assert.Equal("Jahresabschluss", loLoaded.TemplateRecord.Name);
        Assert.Equal("Prüfgesellschaft", loLoaded.TemplateRecord.BindingVendor);
        Assert.Equal(250m, Convert.ToDecimal(Variable(loLoaded, "Umsatz").Assignment.Value));
        Assert.Equal(2, Variable(loLoaded, "Umsatz").NodesRefHandler.References.Count);
        Assert.False(loLoaded.ConvertedOnLoadAndUnsaved);

        // Saving over the file again goes through a backup that is removed once the save is done.
        SetValue(Variable(loLoaded, "Umsatz"), 300m);
        loLoaded.SaveContainer(true, null, true);
        Assert.False(File.Exists(lsFile + ".bck"));
        Assert.Equal(300m, Convert.ToDecimal(Variable(Load(lsFile), "Umsatz").Assignment.Value));
    }

    [Fact]
    public void Backup_of_a_failed_save_is_restored_on_load_and_blocks_saving_under_the_same_name()
    {
        string lsFile = Save(NewContainer(), "sicher.audit");
        File.Copy(lsFile, lsFile + ".bck");
        File.WriteAllText(lsFile, "halb geschrieben");

        Container loC = new Container();
        loC.LoadContainer(true, lsFile, true);
        Assert.Equal(250m, Convert.ToDecimal(Variable(loC, "Umsatz").Assignment.Value));
        Assert.Equal("halb geschrieben", File.ReadAllText(lsFile + ".damaged"));
        Assert.False(loC.IsBackupFileAvailable(lsFile));

        File.Copy(lsFile, lsFile + ".bck");
        Assert.Contains("Backup-File", Assert.Throws<Exception>(() => loC.SaveContainer(true, null, true)).Message);
    }

    [Fact]
    public void Partly_loaded_container_is_refused_under_another_name_before_that_file_is_touched()
    {
        string lsOther = Save(NewContainer(), "anderer.audit");
        Container loC = Load(Save(NewContainer(), "teil.audit"));
        loC.DialogTreeAvailable = false;

        Assert.Contains("teilweise geladener", Assert.Throws<Exception>(() => loC.SaveContainerAs(true, lsOther, null, true, true, false)).Message);
        Assert.False(loC.IsBackupFileAvailable(lsOther));
    }

    [Fact]
    public void Load_refuses_a_zip_that_is_no_container_and_a_container_of_a_newer_structure()
    {
        string lsZip = Path.Combine(_Dir, "fremd.zip");
        Assert.True(new SharpZipLibFile().Create(lsZip, false, ""));
        Assert.Contains("ist ungültig", Assert.Throws<Exception>(() => Load(lsZip)).Message);

        Container loNewer = NewContainer();
        loNewer.MetaData.StructureVersion = 9.0;
        string lsFile = Save(loNewer, "neuer.audit", false);
        Assert.Contains("ist für einen neueren AuditEditor", Assert.Throws<Exception>(() => Load(lsFile)).Message);
    }

    [Fact]
    public void Old_structure_version_is_converted_on_load_and_its_individualizations_become_adaptions()
    {
        Container loOld = NewContainer();
        ChapterNode loChapter = (ChapterNode)loOld.DocumentTreeHandler.RootNode.Nodes[0];
        ParagraphItem loHidden = (ParagraphItem)loChapter.Nodes[0].Item;
        loHidden.BlockIndividualization = new AuditData.BlockIndividualization { TextPosition = AuditData.BlockIndividualization.IndividualTextPositions.Remove, Paragraphs = new List<AuditData.UserParagraph>() };
        loHidden.IndividualizationModifyWinLogin = "alt";
        ParagraphItem loPrefixed = Add<ParagraphNode>(loOld, loChapter, typeof(ParagraphItem), "Zweiter").Item;
        loPrefixed.BlockIndividualization = new AuditData.BlockIndividualization
        {
            TextPosition = AuditData.BlockIndividualization.IndividualTextPositions.Before,
            Paragraphs = new List<AuditData.UserParagraph> { new AuditData.UserParagraph { Text = "Vorab", Style = "Standard" } }
        };
        loOld.MetaData.StructureVersion = 1.0;
        string lsFile = Save(loOld, "alt.audit", false);

        Container loC = Load(lsFile);
        Assert.Equal(1.8, loC.MetaData.StructureVersion);
        Assert.True(loC.ConvertedOnLoadAndUnsaved);
        List<BaseNode> loNodes = ((ChapterNode)loC.DocumentTreeHandler.RootNode.Nodes[0]).Nodes.ToList();
        Assert.True(loNodes[0].Item.AdaptionFlags.HideInDocumentFlag);
        Assert.Equal("alt", loNodes[0].Item.AdaptionFlagsModifyWinLogin);
        AdaptionParagraphNode loAdaption = Assert.IsType<AdaptionParagraphNode>(loNodes[1]);
        Assert.Equal("Vorab", Assert.IsType<PargraphAdaption>(Assert.Single(loAdaption.Item.Adaptions)).Text);
        Assert.Equal("Zweiter", loNodes[2].Item.Name);
        Assert.DoesNotContain(loC.DatastoreHandler.GetItems<BaseItem>(), i => i.HasIndividualizedParagraphs());
    }

    [Fact]
    public void Search_filters_find_their_items()
    {
        Container loC = NewContainer();
        Func<BaseSearchSettings, string[]> loFind = poFilter => loC.GetSearchJumpPoints(_Dir, poFilter, "pruefer", 0).Childs
            .Cast<GroupJumpPoint>().Where(g => g.GroupType == GroupJumpPoint.GroupTypes.SearchClassGroup)
            .SelectMany(g => g.Childs).Select(j => j.Text + ": " + j.DetailText).ToArray();

        Assert.Equal(new[] { "Stichtag: Keine Formatangabe in der Deklaration" }, loFind(new FindClassElementsWithouFormatDefinitions()));
        Assert.Equal(new[] { "Name: Formatangabe '0.00' bei einem Text- oder Ja/Nein-Element" }, loFind(new FindStrangeFormats()));
        Assert.Equal(new[] { "Umsatz: Geändert von pruefer am " + new DateTime(2024, 3, 1) }, loFind(new FindAllAssignedVars()));

        // A format that shows no digit, and one the value cannot be written with, are strange too.
        NumericVariableNode loShown = loC.DocumentTreeHandler.RootNode.GetAllChildNodesByTypeRecursivly<NumericVariableNode>().Single();
        loShown.ValueFormat = "Betrag";
        ((BaseClassElementNode)Variable(loC, "Stichtag").DeclarationNode).ValueFormat = "{x}";
        string[] loStrange = loFind(new FindStrangeFormats());
        Assert.Contains("Umsatz: Formatangabe 'Betrag' zeigt keine Ziffer des Werts", loStrange);
        Assert.Contains("Stichtag: Formatangabe '{x}' ist ungültig", loStrange);
    }

    [Fact]
    public void Statistics_count_items_and_variables()
    {
        Container loC = NewContainer();
        var loVariables = loC.GetClassVariableStatistic();
        Assert.Equal(3, loVariables.Items);
        Assert.Equal(1, loVariables.UserAssignedVariables);
        Assert.Equal(2, loVariables.UnassignedVariables);
        Assert.Equal(new DateTime(2024, 3, 1), loVariables.LastChangeDate);
        var loItems = loC.GetContainerStatistic();
        Assert.Equal(loC.DatastoreHandler.GetItems().Count, loItems.Items);
        Assert.Equal(3, loItems.VariableItems);
        Assert.Equal(0, loItems.UnreferencedItems);
    }

    [Fact]
    public void Copied_class_branch_is_pasted_into_another_container_and_merges_by_name()
    {
        Container loSource = NewContainer();
        ClassNode loCompany = (ClassNode)loSource.ClasstreeHandler.RootNode.Nodes[0];
        Add<NumericVariableNode>(loSource, loCompany, typeof(NumericVariableItem), "Mitarbeiter");
        CopyContainer loCopy = loSource.CopyClassBranch(loCompany);

        Container loTarget = NewContainer();
        ClassNodeCopy loClassCopy = Assert.IsType<ClassNodeCopy>(Assert.Single(loCopy.CopyNodes));
        loClassCopy.Paste(loTarget.ClasstreeHandler, loTarget.DatastoreHandler, loTarget.ClasstreeHandler.RootNode, false);

        ClassNode loMerged = (ClassNode)Assert.Single(loTarget.ClasstreeHandler.RootNode.Nodes);
        Assert.Equal(new[] { "Umsatz", "Stichtag", "Name", "Mitarbeiter" }, loMerged.Nodes.Select(n => n.Item.Name));
        Assert.Same(loTarget.DatastoreHandler.GetItemByKey(loMerged.Nodes[3].ItemKey), loMerged.Nodes[3].Item);
    }

    [Fact]
    public void Archive_records_are_read_from_the_container_file()
    {
        Container loC = NewContainer();
        BaseClassVariableItem loRevenue = Variable(loC, "Umsatz");
        loRevenue.Note = new AuditData.NodeNote { Text = "geprüft" };
        loRevenue.NoteModifyWinLogin = "pruefer";
        string lsFile = Save(loC, "archiv.audit");

        List<BaseArchiveRecord> loRecords = Container.AMGetArchiveRecordsFromFile(lsFile);
        ArchiveValueRecord loValue = loRecords.OfType<ArchiveValueRecord>().Single(r => r.Name == "Umsatz");
        Assert.True(loValue.IsAssigned);
        Assert.Equal("pruefer", loValue.ModifyWinLogin);
        Assert.Equal(3, loRecords.OfType<ArchiveValueRecord>().Count());
        Assert.Equal("geprüft", Assert.Single(loRecords.OfType<ArchiveNoteRecord>()).Note);
    }

    [Fact]
    public void Sealed_container_with_a_changed_file_is_refused_by_the_seal_check()
    {
        string lsFile = Save(NewContainer(), "siegel.audit");
        Assert.Equal(IntegrityStatus.SealMissing, ContainerIntegrity.CheckContainerFile(lsFile).Status);

        ContainerIntegrity.SealContainerFile(lsFile, "pruefer");
        Assert.Equal(IntegrityStatus.Valid, ContainerIntegrity.CheckContainerFile(lsFile).Status);
        string lsCopy = ContainerIntegrity.CreateUnsealedCopy(lsFile);
        Assert.False(ContainerIntegrity.HasSeal(lsCopy));
        ContainerIntegrity.DeleteUnsealedCopy(lsFile, lsCopy);

        using (BaseZipFile loZip = ContainerStructure.Open(lsFile))
        {
            ContainerStructure.AddSpecialEntryString(loZip, ContainerStructure.SpecialEntries.AE_DataStore, DateTime.Now,
                loZip.ExtractEntryString("Data/AE/Datastore.xml").Replace("Umsatz", "Gewinn"));
        }
        IntegrityResult loResult = ContainerIntegrity.CheckContainerFile(lsFile);
        Assert.Equal(IntegrityStatus.SealInvalid, loResult.Status);
        Assert.Equal("Data/AE/Datastore.xml (geändert)", loResult.Reason);
    }

    [Fact]
    public void Unsealed_container_of_an_older_structure_is_not_reported_valid()
    {
        Container loC = NewContainer();
        loC.MetaData.StructureVersion = 1.7;
        string lsFile = Save(loC, "alt.audit", false);
        Assert.Equal(IntegrityStatus.SealMissing, ContainerIntegrity.CheckContainerFile(lsFile).Status);
    }

    [Fact]
    public void Permissions_and_efforts_set_to_a_file_hand_back_their_merge_results()
    {
        string lsFile = Save(NewContainer(), "rechte.audit");
        var loPermissions = new PermissionsSeries();
        var loEfforts = new PredictedEffortSeries();
        Container.AMGetPermissonsAndEffortsFromFile(lsFile, ref loPermissions, loEfforts);

        MergeResult loPermissionResult = null, loEffortResult = null;
        Container.AMSetPermissionsAndEffortsToFile(lsFile, "pruefer", new AssessmentsRecord(), loPermissions, loEfforts,
            ref loPermissionResult, ref loEffortResult);
        Assert.Equal(loPermissions.Actions.Count, loPermissionResult.TotalActionCount);
        Assert.Equal(loEfforts.Actions.Count, loEffortResult.TotalActionCount);
    }

    [Fact]
    public void Signing_and_signature_check_refuse_a_key_the_vendor_key_list_does_not_name()
    {
        Container loC = NewContainer();
        VendorKey loKey = TestKey();
        Assert.Equal("Der Herstellerschlüssel ist zum Signieren nicht zugelassen.",
            Assert.Throws<Exception>(() => loC.SignAll(null, loKey, "1.0.0", 2, false, true)).Message);
        Assert.False(loC.IsSigned());
        Assert.Throws<Exception>(() => loC.HasValidSignatures());

        loC.MetaData.VendorPublicKey = loKey.GetPublicKey();
        Assert.True(loC.IsSigned());
        Assert.False(loC.HasValidSignatures());
    }

    private static VendorKey TestKey() => TestKeys.NewVendorKey<VendorKey>();
}
