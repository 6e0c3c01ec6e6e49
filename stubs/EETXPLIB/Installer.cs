// Stand-in for the components installer EETXPLIB.EXE. EETXP starts it with /DIR=<program folder>
// when a Rebex library is missing or of another version; it writes the stand-in libraries it
// carries into that folder.
using System;
using System.IO;
using System.Reflection;

class Installer
{
    static int Main(string[] args)
    {
        string arg = string.Join(" ", args);
        if (!arg.StartsWith("/DIR=", StringComparison.OrdinalIgnoreCase))
        {
            Console.Error.WriteLine("EETXPLIB /DIR=<folder>");
            return 1;
        }
        var assembly = Assembly.GetExecutingAssembly();
        foreach (string name in assembly.GetManifestResourceNames())
        {
            // A new file, not the old one overwritten: EETXP may still have the old one loaded.
            File.Delete(Path.Combine(arg.Substring(5), name));
            using (var resource = assembly.GetManifestResourceStream(name))
            using (var file = File.Create(Path.Combine(arg.Substring(5), name)))
            {
                resource.CopyTo(file);
            }
        }
        return 0;
    }
}
