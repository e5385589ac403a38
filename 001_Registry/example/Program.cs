using System;
using Registry;

namespace RegistryExample
{
    [Serializable]
    public class Account
    {
        public string User { get; set; }

        [EncryptedConfigurationItem]
        public string Password { get; set; }
    }

    /// <summary>
    /// Plays the service host's part: opens a configuration namespace under CurrentUser on the
    /// key it is given, writes settings, reads them back and prints them.
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length != 1)
            {
                Console.WriteLine("RegistryExample <registry key, e.g. Software\\Example>");
                return 1;
            }

            using (var service = new RegistryConfigurationService(args[0], "CurrentUser"))
            {
                // The extensions take only types with a parameterless constructor, so the string
                // setting goes through the service's writer and reader.
                using (var writer = service.GetWriter())
                {
                    writer.WriteSetting("Greeting", "hello");
                    writer.CommitChanges();
                }
                service.WriteSingleSetting("Port", 8080);
                service.WriteSingleSetting("Account", new Account { User = "admin", Password = "secret" });

                using (var reader = service.GetReader())
                {
                    Console.WriteLine("Greeting = {0}", reader.ReadSetting<string>("Greeting"));
                }
                Console.WriteLine("Port = {0}", service.ReadSingleSetting<int>("Port"));
                var account = service.ReadSingleSetting<Account>("Account");
                Console.WriteLine("Account = {0} / {1}", account.User, account.Password);

                using (var child = service.OpenChildNamespace("Child"))
                {
                    child.WriteSingleSetting("Level", 2);
                    Console.WriteLine("{0}: Level = {1}", child.FullName, child.ReadSingleSetting<int>("Level"));
                }
            }

            return 0;
        }
    }
}
