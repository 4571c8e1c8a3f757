/*
 * Tests Form1 and RegistryFile against small registry texts that are written as UTF-16 files in
 * temporary folders. Private designer fields and handlers are reached by name through reflection,
 * so the tests follow the same steps as the buttons and tree events. Open loads one side's
 * RegistryFile and then rebuilds that side's tree. Node finds a tree node by its path of labels,
 * and Data looks up one entry's data. Parallel runs are turned off because one test changes the
 * process-wide current directory and an environment variable.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using RGU;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class Form1Tests
{
    /// <summary>
    /// Both sides hold Software\A, where "Same" is identical and "Str" differs. Sub exists only on
    /// the left and B only on the right, and the right text has no blank line after its header.
    /// </summary>
    const string LeftText = "REGEDIT4\r\n\r\n[HKEY_LOCAL_MACHINE\\Software\\A]\r\n\"Str\"=\"left\"\r\n\"Same\"=dword:1\r\n[HKEY_LOCAL_MACHINE\\Software\\A\\Sub]\r\n\"X\"=\"1\"\r\n";
    const string RightText = "REGEDIT4\r\n[HKEY_LOCAL_MACHINE\\Software\\A]\r\n\"Str\"=\"right\"\r\n\"Same\"=dword:1\r\n[HKEY_LOCAL_MACHINE\\Software\\B]\r\n\"Y\"=\"2\"\r\n";

    internal static string TempFile(string name, string text)
    {
        // Each fixture gets its own random folder, so equal file names never collide, and
        // saved.rgu can be written next to its source.
        string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        Directory.CreateDirectory(folder);
        string fileName = Path.Combine(folder, name);
        // File.WriteAllText with Encoding.Unicode writes UTF-16 with a byte order mark.
        File.WriteAllText(fileName, text, System.Text.Encoding.Unicode);
        return fileName;
    }

    static T Get<T>(Form1 form, string name)
    {
        // A wrong or renamed field name makes GetField return null, so the test fails with a
        // NullReferenceException here rather than at compile time.
        return (T)typeof(Form1).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
    }

    static void Call(Form1 form, string name, params object[] args)
    {
        // Exceptions thrown by the handler arrive wrapped in a TargetInvocationException.
        typeof(Form1).GetMethod(name, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, args);
    }

    // What OpenButton_Click does once its dialog has returned the file.
    static TreeView Open(Form1 form, string side, string fileName)
    {
        TreeView treeView = Get<TreeView>(form, "treeView" + side);
        Get<RegistryFile>(form, side + "File").OpenFile(fileName);
        Call(form, "PopulateTreeView", treeView, Get<RegistryFile>(form, side + "File"));
        return treeView;
    }

    static Form1 OpenBoth()
    {
        Form1 form = new Form1();
        form.Show();
        Open(form, "Left", TempFile("left.rgu", LeftText));
        Open(form, "Right", TempFile("right.rgu", RightText));
        return form;
    }

    static TreeNode Node(TreeView treeView, params string[] path)
    {
        TreeNodeCollection nodes = treeView.Nodes;
        TreeNode node = null;
        foreach (string text in path)
        {
            // Single throws if no child, or more than one, has this text, so duplicate labels fail
            // the test.
            node = nodes.Cast<TreeNode>().Single(n => n.Text == text);
            nodes = node.Nodes;
        }
        return node;
    }

    static string Data(Form1 form, string side, string key, string name)
    {
        Entry entry = new Entry { Key = key, Name = name };
        string data;
        // Gives null when the entry is absent, which lets tests assert that a copy or rename did
        // or did not create or remove it.
        return Get<RegistryFile>(form, side + "File").Entries.TryGetValue(entry, out data) ? data : null;
    }

    [Fact]
    public void FormOpensWithTwoEmptyTrees()
    {
        using (Form1 form = new Form1())
        {
            form.Show();
            Assert.Equal("No file opened", Get<Label>(form, "labelLeft").Text);
            Assert.Equal("No file opened", Get<Label>(form, "labelRight").Text);
            Assert.Empty(Get<TreeView>(form, "treeViewLeft").Nodes);
            Assert.NotNull(Get<ToolStripButton>(form, "OpenRightButton").Image);
            Assert.False(Get<ToolStripButton>(form, "SaveLeftButton").Enabled);
        }
    }

    [Fact]
    public void OpenShowsKeysNestedWithTheirValues()
    {
        using (Form1 form = new Form1())
        {
            TreeView tree = Open(form, "Left", TempFile("left.rgu", LeftText));
            TreeNode key = Node(tree, "HKEY_LOCAL_MACHINE", "Software", "A");
            // Key nodes carry no Tag, while value nodes are tagged with their Entry.
            Assert.Null(key.Tag);
            // A value node is labelled name=data, and the subkey Sub is listed after both values.
            Assert.Equal(new[] { "\"Same\"=dword:1", "\"Str\"=\"left\"", "Sub" }, key.Nodes.Cast<TreeNode>().Select(n => n.Text));
            Assert.Equal(new Entry { Key = "HKEY_LOCAL_MACHINE\\Software\\A\\Sub", Name = "\"X\"" }, Node(tree, "HKEY_LOCAL_MACHINE", "Software", "A", "Sub", "\"X\"=\"1\"").Tag);

            // The same tree is reused: a file without the REGEDIT4 header leaves it empty rather
            // than keeping the earlier content.
            Open(form, "Left", TempFile("noheader.rgu", LeftText.Replace("REGEDIT4", "REGEDIT5")));
            Assert.Empty(tree.Nodes);
        }
    }

    [Fact]
    public void OpenHiveThroughTheCompiler()
    {
        // Mono starts the stand-in rgucomp.exe from the working directory, where the build puts it.
        System.Environment.CurrentDirectory = System.AppDomain.CurrentDomain.BaseDirectory;
        // As in a build shell, where the compiler's variable is already set.
        System.Environment.SetEnvironmentVariable("_FLATRELEASEDIR", "release");
        RegistryFile hive = new RegistryFile();
        hive.OpenFile(TempFile("right.hv", RightText));
        // The three entries are A\Str, A\Same and B\Y from RightText, read back from the
        // compiler's output.
        Assert.Equal(3, hive.Entries.Count);
        Assert.Equal("\"2\"", hive.Entries[new Entry { Key = "HKEY_LOCAL_MACHINE\\Software\\B", Name = "\"Y\"" }]);
    }

    [Fact]
    public void SaveWritesAFileThatOpensToTheSameEntries()
    {
        RegistryFile file = new RegistryFile();
        // Substring(8) drops "REGEDIT4", so "Top" comes before any key header; with Str, Same and
        // X this makes the four entries checked below.
        file.OpenFile(TempFile("a.rgu", "REGEDIT4\r\n\"Top\"=\"t\"\r\n" + LeftText.Substring(8)));
        string saved = Path.Combine(Path.GetDirectoryName(file.FileName), "saved.rgu");
        file.SaveFile(saved);
        // Saving under a new name also makes that name the file's current one.
        Assert.Equal(saved, file.FileName);

        RegistryFile again = new RegistryFile();
        again.OpenFile(saved);
        Assert.Equal(4, again.Entries.Count);
        Assert.Equal(file.Entries, again.Entries);
    }

    [Fact]
    public void CopyAValueOrAKeyWithAllBelowIt()
    {
        using (Form1 form = OpenBoth())
        {
            TreeView left = Get<TreeView>(form, "treeViewLeft");
            left.SelectedNode = Node(left, "HKEY_LOCAL_MACHINE", "Software", "A", "\"Str\"=\"left\"");
            // Copying a value node copies only that entry, overwriting the right's "right" with
            // "left".
            Call(form, "CopyToRight_Click", null, null);
            Assert.Equal("\"left\"", Data(form, "Right", "HKEY_LOCAL_MACHINE\\Software\\A", "\"Str\""));
            Assert.Null(Data(form, "Right", "HKEY_LOCAL_MACHINE\\Software\\A\\Sub", "\"X\""));
            Assert.NotNull(Node(Get<TreeView>(form, "treeViewRight"), "HKEY_LOCAL_MACHINE", "Software", "A", "\"Str\"=\"left\""));

            TreeView right = Get<TreeView>(form, "treeViewRight");
            right.SelectedNode = Node(right, "HKEY_LOCAL_MACHINE", "Software");
            // Copying a key copies every entry below it, including B\Y and the nested A\Sub\X.
            Call(form, "CopyToLeft_Click", null, null);
            Assert.Equal("\"2\"", Data(form, "Left", "HKEY_LOCAL_MACHINE\\Software\\B", "\"Y\""));
            Assert.Equal("\"1\"", Data(form, "Left", "HKEY_LOCAL_MACHINE\\Software\\A\\Sub", "\"X\""));
            Assert.NotNull(Node(left, "HKEY_LOCAL_MACHINE", "Software", "B", "\"Y\"=\"2\""));
        }
    }

    [Fact]
    public void CopyIsOfferedTowardTheTreeWithoutFocusOnceBothFilesAreOpen()
    {
        using (Form1 form = new Form1())
        {
            form.Show();
            Open(form, "Left", TempFile("left.rgu", LeftText));
            // With only one file open, copying stays hidden and HideIdentical stays disabled.
            Call(form, "treeView_Enter", Get<TreeView>(form, "treeViewLeft"), null);
            Assert.False(Get<ToolStripButton>(form, "CopyToRight").Available);
            Assert.False(Get<ToolStripButton>(form, "HideIdentical").Enabled);

            Open(form, "Right", TempFile("right.rgu", RightText));
            // With focus on the right tree, copying is offered toward the left only.
            Call(form, "treeView_Enter", Get<TreeView>(form, "treeViewRight"), null);
            Assert.True(Get<ToolStripButton>(form, "CopyToLeft").Available);
            Assert.False(Get<ToolStripButton>(form, "CopyToRight").Available);
            Assert.True(Get<ToolStripButton>(form, "HideIdentical").Enabled);
        }
    }

    [Fact]
    public void HideIdenticalLeavesOutTheEntriesBothFilesHold()
    {
        using (Form1 form = OpenBoth())
        {
            // The trees are read right after, so setting Checked alone must rebuild them. "Same"
            // is hidden as identical, while "Str" differs and stays.
            Get<ToolStripButton>(form, "HideIdentical").Checked = true;
            TreeNode key = Node(Get<TreeView>(form, "treeViewRight"), "HKEY_LOCAL_MACHINE", "Software", "A");
            Assert.Equal(new[] { "\"Str\"=\"right\"" }, key.Nodes.Cast<TreeNode>().Select(n => n.Text));

            Get<ToolStripButton>(form, "HideIdentical").Checked = false;
            // Both Str and Same show again.
            Assert.Equal(2, Node(Get<TreeView>(form, "treeViewRight"), "HKEY_LOCAL_MACHINE", "Software", "A").Nodes.Count);
        }
    }

    [Fact]
    public void EditingAValueChangesItsEntry()
    {
        using (Form1 form = OpenBoth())
        {
            TreeView left = Get<TreeView>(form, "treeViewLeft");
            TreeNode node = Node(left, "HKEY_LOCAL_MACHINE", "Software", "A", "\"Str\"=\"left\"");
            TreeNode key = Node(left, "HKEY_LOCAL_MACHINE");
            key.BeginEdit();
            // A key node must not enter edit mode; only values can be edited.
            Assert.False(key.IsEditing);

            // A null label, which is what the tree passes when an edit ends unchanged, leaves the
            // entry as it was.
            Call(form, "treeView_AfterLabelEdit", left, new NodeLabelEditEventArgs(node, null));
            Assert.Equal("\"left\"", Data(form, "Left", "HKEY_LOCAL_MACHINE\\Software\\A", "\"Str\""));
            NodeLabelEditEventArgs noLine = new NodeLabelEditEventArgs(node, "no equals sign");
            Call(form, "treeView_AfterLabelEdit", left, noLine);
            // Text without an equals sign is rejected and the entry is kept.
            Assert.True(noLine.CancelEdit);
            Assert.Equal("\"left\"", Data(form, "Left", "HKEY_LOCAL_MACHINE\\Software\\A", "\"Str\""));

            // Renaming moves the data to the new name, removes the old entry and retags the node.
            Call(form, "treeView_AfterLabelEdit", left, new NodeLabelEditEventArgs(node, "\"New\"=\"edited\""));
            Assert.Null(Data(form, "Left", "HKEY_LOCAL_MACHINE\\Software\\A", "\"Str\""));
            Assert.Equal("\"edited\"", Data(form, "Left", "HKEY_LOCAL_MACHINE\\Software\\A", "\"New\""));
            Assert.Equal(new Entry { Key = "HKEY_LOCAL_MACHINE\\Software\\A", Name = "\"New\"" }, node.Tag);
        }
    }
}

public class RegistryFileTests
{
    [Fact]
    public void ContinuedLinesRepeatedNamesAndOrder()
    {
        RegistryFile file = new RegistryFile();
        // A trailing comma continues a multi_sz line. A trailing backslash continues hex, with the
        // backslash and indentation dropped. A repeated name keeps its last data, and comment
        // lines and lines without an equals sign are skipped.
        file.OpenFile(Form1Tests.TempFile("rules.rgu", string.Join("\r\n", new[] {
            "REGEDIT4",
            "[HKLM\\B]",
            "\"M\"=multi_sz:\"a\",",
            "   \"b\",",
            "   \"c\"",
            "\"H\"=hex:01,02,\\",
            "   03,\\",
            "   04",
            "\"M\"=multi_sz:\"last\"",
            "// a comment",
            "a line without an equals sign",
            "[HKLM\\A]",
            "\"Z\"=\"z\"",
            "\"A\"=\"a\"" })));
        // Entries come out sorted by key, then by name, not in file order.
        Assert.Equal(new[] { "HKLM\\A \"A\"", "HKLM\\A \"Z\"", "HKLM\\B \"H\"", "HKLM\\B \"M\"" },
            file.Entries.Keys.Select(e => e.Key + " " + e.Name));
        Assert.Equal("hex:01,02,03,04", file.Entries[new Entry { Key = "HKLM\\B", Name = "\"H\"" }]);
        Assert.Equal("multi_sz:\"last\"", file.Entries[new Entry { Key = "HKLM\\B", Name = "\"M\"" }]);
    }
}
