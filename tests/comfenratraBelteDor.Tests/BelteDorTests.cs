/*
 * Tests two parts of the library: how DialogLogWrapper filters entries by level and decides
 * whether it is enabled, and how InternalStorage saves settings per process and reads them back.
 * Each test uses a fresh file name or process name, so runs do not share state.
 */
using System;
using System.IO;
using CalroTec;
using com.fenratra.BelteDor;
using com.fenratra.BelteDor.Tools;
using Xunit;

public class BelteDorTests
{
    /// <summary>
    /// Builds the configuration field the logger takes: the log path as its value, with the level
    /// and the date flag as attributes.
    /// </summary>
    private static IField LogField(string file, string level)
    {
        IField field = new CField();
        field.Name = "LogFile";
        field.Value = file;
        field.Attributes = new CFieldCollection();
        field.Attributes.AddField("LogLevel", level);
        field.Attributes.AddField("IncludeDate", "false");
        return field;
    }

    [Fact]
    public void DialogLogWritesOnlyWhatItsLevelLetsThrough()
    {
        // The GUID folder does not exist yet, so reading the file back proves the logger created
        // it.
        string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString(), "dialog.log");
        // Level "100" drops debug entries but writes info, warning and error.
        var log = new DialogLogWrapper(LogField(file, "100"));
        Assert.True(log.Enabled);
        log.WriteDebug("debug entry");
        log.WriteInfo("info entry");
        log.WriteWarning("warning entry");
        log.WriteError("error entry");
        string text = File.ReadAllText(file);
        Assert.DoesNotContain("debug entry", text);
        // Checks the entry layout: level, arrow, then the calling class and method in brackets,
        // then the message.
        Assert.Contains("INFO --> [BelteDorTests::DialogLogWritesOnlyWhatItsLevelLetsThrough] - info entry", text);
        Assert.Contains("warning entry", text);
        Assert.Contains("error entry", text);
        // A logger made for the same file keeps what is in it.
        Assert.True(new DialogLogWrapper(LogField(file, "100")).Enabled);
        // The info entry from the first logger is still there, so the second logger did not
        // truncate the file.
        Assert.Contains("info entry", File.ReadAllText(file));
    }

    [Fact]
    public void DialogLogWithoutAFileOrWithABadLevelIsOff()
    {
        // An empty path or a non-numeric level such as "high" leaves the logger disabled.
        Assert.False(new DialogLogWrapper(LogField("", "100")).Enabled);
        Assert.False(new DialogLogWrapper(LogField(Path.Combine(Path.GetTempPath(), "bad-level.log"), "high")).Enabled);
    }

    [Fact]
    public void SettingsAreSavedAndReadBackPerProcess()
    {
        IParameterList settings = new CParameterList();
        settings.FieldCollection.AddField("PreviewSize", "256");
        IStructure page = new CStructure();
        page.Name = "Page";
        page.Add(new CField { Name = "Id", Value = "7" });
        settings.StructureCollection.Add(page);
        // The unique process name keeps this run's saved settings apart from any other run's.
        string process = "Test" + Guid.NewGuid().ToString("N");

        InternalStorage.Config_Save(settings, process);
        IParameterList read = InternalStorage.Config_Read(process);

        // Both the top-level fields and the fields inside a structure survive the save and read.
        Assert.Equal("256", read.FieldCollection.getItemByName2("PreviewSize"));
        Assert.Equal("7", read.getStructure("Page").FieldCollection.getItemByName2("Id"));
        // Reading a process that was never saved gives null, not an empty list.
        Assert.Null(InternalStorage.Config_Read("Unknown" + process));
        Assert.True(Directory.Exists(InternalStorage.Config_GetFileName()));
    }
}
