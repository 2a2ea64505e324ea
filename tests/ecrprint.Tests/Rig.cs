/*
 * Gives each test a fresh temporary folder holding a copy of the built ecrprint output. It reads
 * and writes the folder's files in code page 1251 and runs mono and the cable script there as
 * child processes. StartDevice must come before Run for commands to reach a device. Dispose stops
 * the cable only if StartDevice was called, then deletes the folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using Xunit;

namespace ecrprint.Tests
{
    /// <summary>
    /// Runs the built ecrprint.exe as its users do: in a folder of its own that holds it, ecrprint.xml
    /// and the input file, under Mono, with the cable and the device stand-in on ./COM1 there.
    /// </summary>
    public sealed class Rig : IDisposable
    {
        public static readonly string Root = FindRoot();
        public static readonly Encoding Cp1251 = RegisterCp1251();
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "rig-" + Guid.NewGuid().ToString("N"));
        private bool cable;

        public Rig()
        {
            Directory.CreateDirectory(Folder);
            // Copies every file of the net48 Debug build, so a Delete, such as of Accent.Ecr.dll,
            // changes only this rig's copy.
            foreach (string f in Directory.GetFiles(Path.Combine(Root, "001_ecrprint", "src", "bin", "Debug", "net48")))
                File.Copy(f, Path.Combine(Folder, Path.GetFileName(f)));
        }

        private static Encoding RegisterCp1251()
        {
            // On .NET Core, code page 1251 is only available after this provider is registered.
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
            return Encoding.GetEncoding(1251);
        }

        private static string FindRoot()
        {
            // TrimEnd drops a trailing slash; without it, GetDirectoryName would return the same
            // folder instead of its parent.
            string d = AppContext.BaseDirectory;
            while (!Directory.Exists(Path.Combine(d, "stubs"))) d = Path.GetDirectoryName(d.TrimEnd('/'));
            return d;
        }

        public void StartDevice()
        {
            cable = true;
            Exec("bash", Path.Combine(Root, "stubs", "cable.sh"), "start", "COM1", "ecr", "tape.txt");
        }

        /// <summary>Runs ecrprint as the README's start command does; returns its console output and exit code.</summary>
        public (string Output, int ExitCode) Run(params string[] args)
        {
            // mono receives "--interpreter", then ecrprint.exe, then the test's own arguments.
            string[] all = new string[args.Length + 2];
            all[0] = "--interpreter";
            all[1] = "ecrprint.exe";
            args.CopyTo(all, 2);
            return Exec("mono", all);
        }

        private (string, int) Exec(string program, params string[] args)
        {
            ProcessStartInfo info = new ProcessStartInfo(program) { WorkingDirectory = Folder, RedirectStandardOutput = true };
            foreach (string a in args) info.ArgumentList.Add(a);
            info.Environment["MONO_IOMAP"] = "all";
            info.Environment["LANG"] = "mk_MK.UTF-8";
            // Every child, whether mono or bash, gets the same environment, with
            // stubs/bin/libptyioctl.so loaded through LD_PRELOAD.
            info.Environment["LD_PRELOAD"] = Path.Combine(Root, "stubs", "bin", "libptyioctl.so");
            using Process p = Process.Start(info);
            // Output is read asynchronously before waiting, so a child that fills the pipe cannot
            // block WaitForExit.
            var output = p.StandardOutput.ReadToEndAsync();
            // A child still running after 30 seconds is killed with its whole process tree, and
            // the assertion then fails the test.
            if (!p.WaitForExit(30000)) p.Kill(true);
            Assert.True(p.HasExited && output.Wait(5000), program + " did not finish");
            return (output.Result, p.ExitCode);
        }

        public string[] Lines(string name) => File.ReadAllLines(Path.Combine(Folder, name), Cp1251);

        /// <summary>
        /// Read with the default UTF-8, which matches the device's BOM-less UTF-8 tape.
        /// </summary>
        public string Tape() => File.ReadAllText(Path.Combine(Folder, "tape.txt"));

        public void Write(string name, string text) => File.WriteAllText(Path.Combine(Folder, name), text, Cp1251);

        public void Delete(string name) => File.Delete(Path.Combine(Folder, name));

        public void Dispose()
        {
            if (cable) Exec("bash", Path.Combine(Root, "stubs", "cable.sh"), "stop", "COM1");
            Directory.Delete(Folder, true);
        }
    }
}
