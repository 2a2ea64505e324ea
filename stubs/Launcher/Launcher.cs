// Stand-in for the serial events that Mono never raises: runs a program in an AppDomain based in the
// program's own folder and raises SerialPort.DataReceived (SerialPort's internal OnDataReceived)
// whenever a SerialPort held in a static field of the program has bytes waiting.
// Usage: Launcher.exe PROGRAM.exe [ARGUMENTS]
using System;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Reflection;
using System.Threading;

namespace Launcher
{
    public class Program : MarshalByRefObject
    {
        static int Main(string[] args)
        {
            string exe = Path.GetFullPath(args[0]);
            AppDomain domain = AppDomain.CreateDomain(Path.GetFileName(exe), null,
                new AppDomainSetup { ApplicationBase = Path.GetDirectoryName(exe) });
            Program inside = (Program)domain.CreateInstanceFromAndUnwrap(typeof(Program).Assembly.Location, typeof(Program).FullName);
            return inside.Run(exe, args.Skip(1).ToArray());
        }

        public int Run(string exe, string[] args)
        {
            Assembly program = Assembly.LoadFrom(exe);
            new Thread(() => Watch(program)) { IsBackground = true }.Start();
            return AppDomain.CurrentDomain.ExecuteAssembly(exe, args);
        }

        /// <summary>
        /// Unlike .NET's own SerialPort, which raises DataReceived by itself as bytes arrive,
        /// events here come from polling every 5 ms, and only for ports held in static fields of
        /// the program's types.
        /// </summary>
        static void Watch(Assembly program)
        {
            MethodInfo raise = typeof(SerialPort).GetMethod("OnDataReceived", BindingFlags.Instance | BindingFlags.NonPublic,
                null, new[] { typeof(SerialDataReceivedEventArgs) }, null);
            object received = typeof(SerialDataReceivedEventArgs)
                .GetConstructor(BindingFlags.Instance | BindingFlags.NonPublic, null, new[] { typeof(SerialData) }, null)
                .Invoke(new object[] { SerialData.Chars });
            FieldInfo[] fields = program.GetTypes()
                .SelectMany(t => t.GetFields(BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic))
                .Where(f => f.FieldType == typeof(SerialPort)).ToArray();
            while (true)
            {
                foreach (FieldInfo field in fields)
                {
                    try
                    {
                        SerialPort port = (SerialPort)field.GetValue(null);
                        if (port != null && port.IsOpen && port.BytesToRead > 0) raise.Invoke(port, new[] { received });
                    }
                    catch (Exception) { }
                }
                Thread.Sleep(5);
            }
        }
    }
}
