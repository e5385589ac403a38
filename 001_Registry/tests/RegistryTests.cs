/*
 * xUnit tests drive RegistryConfigurationService through its readers, writers and extension
 * methods, then check results through the service and sometimes through the raw registry. Every
 * test class except DeepCopyTests derives from RegistryFixture, so each test runs against a fresh,
 * uniquely named key under CurrentUser that is removed afterwards. The model classes are marked
 * Serializable and have parameterless constructors, which the object settings and DeepCopy tests
 * use. Shade, Inner and Secret exercise the enum, nested-subkey and encrypted storage paths.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.Win32;
using Replay.ServiceHost.Contracts.Configuration;
using Xunit;

namespace Registry.Tests
{
    public enum Shade { Red, Blue }

    [Serializable]
    public class Inner { public string Note { get; set; } }

    [Serializable]
    public class Sample
    {
        public string Name { get; set; }
        public int Count { get; set; }
        public Shade Shade { get; set; }
        public Inner Inner { get; set; }
    }

    [Serializable]
    public class Other { public string Name { get; set; } }

    [Serializable]
    public class Secret
    {
        public string User { get; set; }
        [EncryptedConfigurationItem]
        public string Password { get; set; }
    }

    /// <summary>
    /// Each test gets its own key under CurrentUser, deleted afterwards.
    /// </summary>
    public abstract class RegistryFixture : IDisposable
    {
        /// <summary>
        /// The GUID in format "N" is 32 hex digits without hyphens. Because xUnit builds a new
        /// instance for every test, no two tests share a key.
        /// </summary>
        protected readonly string KeyPath = "Software\\RegistryLibraryTests-" + Guid.NewGuid().ToString("N");
        protected readonly RegistryConfigurationService Service;

        protected RegistryFixture()
        {
            Service = new RegistryConfigurationService(KeyPath, "CurrentUser");
        }

        public void Dispose()
        {
            Service.Dispose();
            // Passing false means no exception when a test never caused the key to be created, as
            // in the NamespaceTests that start from a missing key.
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(KeyPath, false);
        }

        // The extensions take only types with a parameterless constructor, so strings go
        // through the service's own reader and writer.
        protected void WriteString(string name, string value)
        {
            using (var writer = Service.GetWriter())
            {
                writer.WriteSetting(name, value);
                writer.CommitChanges();
            }
        }

        protected string ReadString(string name)
        {
            string value;
            using (var reader = Service.GetReader())
            {
                // A setting that is absent is turned into null so callers can assert Null on
                // deleted names.
                return reader.TryReadSetting(name, out value) ? value : null;
            }
        }
    }

    public class SettingsTests : RegistryFixture
    {
        [Fact]
        public void SingleSettingsAreWrittenReadAndDeleted()
        {
            WriteString("name", "alpha");
            Service.WriteSingleSetting("count", 42);
            // Inner is a class-typed property, so it lands in a nested subkey under the "sample"
            // key rather than as a value.
            Service.WriteSingleSetting("sample", new Sample { Name = "s", Count = 3, Shade = Shade.Blue, Inner = new Inner { Note = "n" } });

            Assert.Equal("alpha", ReadString("name"));
            Assert.Equal(42, Service.ReadSingleSetting<int>("count"));
            Sample sample;
            Assert.True(Service.TryReadSingleSetting("sample", out sample));
            Assert.Equal("s", sample.Name);
            Assert.Equal(3, sample.Count);
            Assert.Equal(Shade.Blue, sample.Shade);
            Assert.Equal("n", sample.Inner.Note);

            Service.DeleteSingleSetting("name");
            Service.DeleteSingleSetting("count");
            Service.DeleteSingleSetting("sample");
            int count;
            Assert.Null(ReadString("name"));
            Assert.False(Service.TryReadSingleSetting("count", out count));
            Assert.False(Service.TryReadSingleSetting("sample", out sample));

            // After deletion the test expects a new instance with default properties rather than
            // null.
            var missing = Service.ReadSingleSetting<Sample>("sample");
            Assert.NotNull(missing);
            Assert.Null(missing.Name);
        }

        [Fact]
        public void ReadOrDefaultStoresTheDefaultOnce()
        {
            // The namespace exists already, so a missing int must not read as a stored 0.
            WriteString("other", "x");
            var calls = 0;
            // The first read finds nothing, stores 7 and counts one call. The second read finds
            // the stored 7 and never runs the factory that would return 8, so calls ends at 1.
            Assert.Equal(7, Service.ReadSingleSettingOrDefault("count", () => { calls++; return 7; }));
            Assert.Equal(7, Service.ReadSingleSettingOrDefault("count", () => { calls++; return 8; }));
            Assert.Equal(1, calls);
            Assert.Equal(7, Service.ReadSingleSetting<int>("count"));

            using (var writer = Service.GetWriter())
            {
                // The default is staged inside this writer and is visible to its own reads. The
                // writer is disposed without CommitChanges, so the service afterwards finds
                // nothing under "staged".
                Assert.Equal("d", writer.ReadSingleSettingOrDefault("staged", new Other { Name = "d" }).Name);
                Assert.Equal("d", writer.ReadSetting<Other>("staged").Name);
            }
            Other staged;
            Assert.False(Service.TryReadSingleSetting("staged", out staged));
        }

        [Fact]
        public void ObjectSettingKeepsItsType()
        {
            Service.WriteSingleSetting("sample", new Sample { Name = "s" });
            Other other;
            // A stored object setting is expected to read as false under another type, and
            // overwriting it with another type should throw while leaving the stored Sample
            // intact.
            Assert.False(Service.TryReadSingleSetting("sample", out other));
            Assert.Throws<InvalidOperationException>(() => Service.WriteSingleSetting("sample", new Other { Name = "o" }));
            Assert.Equal("s", Service.ReadSingleSetting<Sample>("sample").Name);
        }

        [Fact]
        public void EncryptedPropertyIsNeverStoredInPlainText()
        {
            Service.WriteSingleSetting("login", new Secret { User = "u", Password = "p@ss" });

            using (var key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(KeyPath + "\\login"))
            {
                Assert.Equal("u", key.GetValue("User"));
                // Both UTF-8 and UTF-16 decodings are searched, since a leaked plain password
                // could appear in either encoding.
                var stored = Assert.IsType<byte[]>(key.GetValue("Password"));
                Assert.DoesNotContain("p@ss", System.Text.Encoding.UTF8.GetString(stored));
                Assert.DoesNotContain("p@ss", System.Text.Encoding.Unicode.GetString(stored));
            }
            Assert.Equal("p@ss", Service.ReadSingleSetting<Secret>("login").Password);
        }
    }

    public class TransactionTests : RegistryFixture
    {
        [Fact]
        public void WriterStagesCommitsAndDiscards()
        {
            using (var writer = Service.GetWriter())
            {
                writer.WriteSetting("name", "staged");
                Assert.Equal("staged", writer.ReadSetting<string>("name"));
                writer.CommitChanges();
            }
            Assert.Equal("staged", ReadString("name"));

            using (var writer = Service.GetWriter())
            {
                // Disposing a writer without CommitChanges is expected to drop both the change to
                // an existing name and the new name.
                writer.WriteSetting("name", "dropped");
                writer.WriteSetting("count", 5);
            }
            int count;
            Assert.Equal("staged", ReadString("name"));
            Assert.False(Service.TryReadSingleSetting("count", out count));

            using (var writer = Service.GetWriter())
            {
                // Writing null and committing is expected to delete the stored value.
                writer.WriteSetting<string>("name", null);
                writer.CommitChanges();
            }
            Assert.Null(ReadString("name"));
        }

        [Fact]
        public void AllSettingsOfOneTypeAreWrittenAndRead()
        {
            Service.WriteSingleSetting("other", new Other { Name = "o" });
            using (var writer = Service.GetWriter())
            {
                writer.WriteAllSettings(new Dictionary<string, Sample> { { "a", new Sample { Name = "A" } }, { "b", new Sample { Name = "B" } } });
                // The pre-existing "other" setting is of type Other, so only the two Sample
                // entries are expected, both through the writer's staged view and after commit.
                Assert.Equal(new[] { "a", "b" }, writer.ReadAllSettings<Sample>().Keys.OrderBy(k => k));
                writer.CommitChanges();
            }

            using (var reader = Service.GetReader())
            {
                var all = reader.ReadAllSettings<Sample>();
                Assert.Equal(new[] { "a", "b" }, all.Keys.OrderBy(k => k));
                Assert.Equal("B", all["b"].Name);
            }

            using (var writer = Service.GetWriter())
            {
                writer.DeleteSetting("a");
                Sample deleted;
                // The deletion is staged only; the writer is never committed, and the test checks
                // just the writer's own view.
                Assert.False(writer.TryReadSetting("a", out deleted));
                Assert.Equal(new[] { "b" }, writer.ReadAllSettings<Sample>().Keys);
            }
        }

        [Fact]
        public void FailedCommitIsRolledBackAndRethrown()
        {
            WriteString("name", "before");
            Service.WriteSingleSetting("sample", new Sample { Name = "kept" });

            using (var writer = Service.GetWriter())
            {
                writer.WriteSetting("name", "after");
                // Writing an Other over the stored Sample makes the commit throw, as in
                // ObjectSettingKeepsItsType. The staged set also holds a changed value, a new name
                // and a delete of a name never stored.
                writer.WriteSetting("sample", new Other { Name = "o" });
                writer.WriteSetting("added", 1);
                writer.DeleteSetting("name2");
                Assert.Throws<InvalidOperationException>(() => writer.CommitChanges());
            }

            // The change to "name" was staged before the failing write, yet it is expected to be
            // undone.
            Assert.Equal("before", ReadString("name"));
            Assert.Equal("kept", Service.ReadSingleSetting<Sample>("sample").Name);
        }
    }

    public class CallbackTests : RegistryFixture
    {
        [Fact]
        public void CommittedObjectSettingReachesCallbacks()
        {
            Service.WriteSingleSetting("sample", new Sample { Name = "old" });

            // Callbacks are awaited through TaskCompletionSource with TrySetResult, so a second
            // call does not throw. The test allows up to ten seconds for both callbacks to fire.
            var global = new TaskCompletionSource<ConfigurationChange>();
            var typed = new TaskCompletionSource<ConfigurationChange<Sample>>();
            var removedCalls = 0;
            Action<ConfigurationChange> removed = c => removedCalls++;
            Service.RegisterCallback(c => global.TrySetResult(c));
            Service.RegisterCallback<Sample>(c => typed.TrySetResult(c));
            Service.RegisterCallback(removed);
            // The callback is removed before the write, and the 200 ms pause below gives it a
            // chance to run before the test checks that it never did.
            Service.UnregisterCallback(removed);

            Service.WriteSingleSetting("sample", new Sample { Name = "new" });

            Assert.True(Task.WaitAll(new Task[] { global.Task, typed.Task }, 10000));
            Assert.Equal("sample", global.Task.Result.Name);
            Assert.Equal("new", ((Sample)global.Task.Result.NewValue).Name);
            Assert.Equal("old", ((Sample)global.Task.Result.OldValue).Name);
            Assert.Equal("sample", typed.Task.Result.Name);
            Assert.Equal("new", typed.Task.Result.NewValue.Name);
            Assert.Equal("old", typed.Task.Result.OldValue.Name);
            Task.Delay(200).Wait();
            Assert.Equal(0, removedCalls);
        }
    }

    public class NamespaceTests : RegistryFixture
    {
        [Fact]
        public void ChildNamespacesAreOpenedAndListed()
        {
            // Neither the key nor any child exists yet, and listing must return empty rather than
            // throw.
            Assert.False(Service.IsKeyExisting());
            Assert.Empty(Service.OpenChildNamespaces());
            Assert.Empty(Service.GetSubkeyNames());

            using (var child = Service.OpenChildNamespace("child"))
            {
                // FullName is expected to be the parent path, a backslash and the child name.
                Assert.Equal(KeyPath + "\\child", child.FullName);
                child.WriteSingleSetting("count", 3);
            }

            // Writing into the child is what creates the parent key.
            Assert.True(Service.IsKeyExisting());
            Assert.Equal(new[] { "child" }, Service.GetSubkeyNames());
            var children = Service.OpenChildNamespaces().ToList();
            Assert.Equal(3, children.Single().ReadSingleSetting<int>("count"));
            // A whitespace-only name is expected to be rejected with ArgumentException.
            Assert.Throws<ArgumentException>(() => Service.OpenChildNamespace(" "));
        }

        [Fact]
        public void BaseKeyNamesMustMatchAHive()
        {
            foreach (var hive in new[] { "ClassesRoot", "CurrentConfig", "CurrentUser", "LocalMachine", "Users" })
                Assert.Equal(hive, new RegistryConfigurationService("x", hive).RegistryBaseKeyName);

            // Hive names must match exactly and case-sensitively; both a lowercase name and the
            // HKEY_ form are rejected.
            Assert.Throws<ArgumentException>(() => new RegistryConfigurationService("x", "currentuser"));
            Assert.Throws<ArgumentException>(() => new RegistryConfigurationService("x", "HKEY_CURRENT_USER"));
        }
    }

    public class InstallerParameterTests : RegistryFixture
    {
        [Fact]
        public void ParameterIsReadAndItsUsageBitSet()
        {
            using (var key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(KeyPath + "\\InstallerParameters"))
            {
                // Installer parameters are read from an InstallerParameters subkey under the
                // service key, so the test plants one there directly.
                key.SetValue("Port", 8080, RegistryValueKind.DWord);
            }

            Assert.True(Service.IsExistingInstallerParameter("Port"));
            Assert.False(Service.IsExistingInstallerParameter("Host"));
            Assert.True(Service.IsUnusedInstallerParameter("Port", 1));

            // Reading with 1 is expected to mark usage 1 only, so the same parameter still counts
            // as unused for 2.
            Assert.Equal(8080, Service.GetInstallerParameter<int>("Port", 1));
            Assert.False(Service.IsUnusedInstallerParameter("Port", 1));
            Assert.True(Service.IsUnusedInstallerParameter("Port", 2));

            // A missing parameter reads as null and is expected to stay unused for 2.
            Assert.Null(Service.GetInstallerParameter<string>("Host", 2));
            Assert.True(Service.IsUnusedInstallerParameter("Host", 2));
        }

        [Fact]
        public void MissingParametersKeyReadsAsUsedAndDefault()
        {
            Assert.False(Service.IsExistingInstallerParameter("Port"));
            // Without the InstallerParameters key a parameter counts as not unused and reads as
            // default(int), 0.
            Assert.False(Service.IsUnusedInstallerParameter("Port", 1));
            Assert.Equal(0, Service.GetInstallerParameter<int>("Port", 1));
        }
    }

    public class DeepCopyTests
    {
        private sealed class Cloneable : ICloneable
        {
            public bool IsClone { get; private set; }
            public object Clone() { return new Cloneable { IsClone = true }; }
        }

        private sealed class Plain { }

        [Fact]
        public void EachKindOfInstanceIsCopiedOrRefused()
        {
            // Null gives null and a value type gives an equal value back.
            Assert.Null(((Sample)null).DeepCopy());
            Assert.Equal(5, 5.DeepCopy());

            var sample = new Sample { Name = "s", Inner = new Inner { Note = "n" } };
            var copy = sample.DeepCopy();
            Assert.NotSame(sample, copy);
            // Inner must be a separate object too, proving the copy is deep.
            Assert.NotSame(sample.Inner, copy.Inner);
            Assert.Equal("n", copy.Inner.Note);

            // For an ICloneable type, the result of Clone is expected, marked by IsClone.
            Assert.True(new Cloneable().DeepCopy().IsClone);
            Assert.Throws<ArgumentException>(() => new Plain().DeepCopy());
            // Typed as object, even a serializable Sample is refused, as is a string requested as
            // Sample.
            Assert.Throws<ArgumentException>(() => ((object)new Sample()).DeepCopy());
            Assert.Throws<ArgumentException>(() => ((object)"text").DeepCopyAs<Sample>());
        }
    }
}
