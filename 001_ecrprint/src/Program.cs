/*
 * Sends each line of a windows-1251 input file to a device on a serial port through the Ecr class,
 * and records one line per input line in three result files. Settings come from an XML file, and
 * the first command-line argument can then replace the input path. Main resolves every path
 * against the current directory, reads settings, checks the files, clears old results and runs the
 * commands. The result lists are static fields written in Main's finally block, so a run that
 * fails early still leaves empty or partial output files.
 */
using Accent.Ecr;
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Text;
using System.Xml;

namespace ecrprint
{
    class Program
    {
        /// <summary>
        /// Set in Main before any file is read or written; the input file and all three result
        /// files use this encoding.
        /// </summary>
        private static Encoding cp1251Encoding;
        private static Version VERSION;
        /// <summary>
        /// Bare names are defaults; Main replaces the matching Location fields with paths in the
        /// current directory.
        /// </summary>
        private static String xmlName = "ecrprint.xml";
        private static String xmlLocation = "ecrprint.xml";
        private static String fileName = "ecrprint.in";
        private static String fileLocation = "ecrprint.in";
        private static String serialPort = "COM1";
        private static int baudRate = 9600;
        private static String outFileName = "ecrprint.out";
        private static String errFileName = "ecrprint.err";
        private static String resFileName = "ecrprint.rs";
        private static String outFileLocation = "ecrprint.out";
        private static String errFileLocation = "ecrprint.err";
        private static String resFileLocation = "ecrprint.rs";
        /// <summary>
        /// The three lists grow in step, one entry per processed input line, so line n of each
        /// result file refers to the same command.
        /// </summary>
        private static List<String> outFileText = new List<string>();
        private static List<String> errFileText = new List<string>();
        private static List<String> resFileText = new List<string>();
        /// <summary>
        /// When true, command data is converted to a byte array before sending instead of being
        /// passed as a string.
        /// </summary>
        private static bool translate = false;
        /// <summary>
        /// Set from /setup/stopOnFail; when true, processing ends at the first result whose
        /// ResultStatus is not STATUS_OK.
        /// </summary>
        private static bool stopOnFail = false;

        /// <summary>
        /// Runs before Main; the empty catch leaves VERSION null on failure, which GetVersion
        /// reports as "Invalid version".
        /// </summary>
        static Program()
        {
            try
            {
                VERSION = Assembly.GetExecutingAssembly().GetName().Version;
                // The handler sees only exceptions nothing else caught; a FileNotFoundException
                // prints a hint and exits with code 1, and any other type falls through to the
                // runtime's default handling.
                AppDomain.CurrentDomain.UnhandledException +=
                    (x, y) =>
                    {
                        Exception e = y.ExceptionObject as Exception;
                        if (e is FileNotFoundException)
                        {
                            Console.WriteLine("Please make sure the DLL is in the same folder - " + e.Message);
                            Environment.Exit(1);
                        }
                    };
            }
            catch (Exception) { }
        }

        static void Main(string[] args)
        {
            try
            {
                Console.WriteLine("Ecr DLL Version: " + Ecr.GetVersion());
                Console.WriteLine("Ecr EXE Version: " + GetVersion());

                cp1251Encoding = Encoding.GetEncoding("windows-1251");

                // Paths are built from the current working directory, not from the executable's
                // folder.
                fileLocation = GetFileLocation(fileName);
                xmlLocation = GetFileLocation(xmlName);
                outFileLocation = GetFileLocation(outFileName);
                errFileLocation = GetFileLocation(errFileName);
                resFileLocation = GetFileLocation(resFileName);   

                // This order sets precedence: the XML defaultInputFileName replaces the default
                // input path, then a command-line argument replaces both.
                ReadXmlSettings();
                ReadSettingsFromArguments(args);

                CheckIfFileExists(fileLocation);
                CheckIfFileExists(xmlLocation);

                // Old results are removed before processing; File.Delete does nothing when a file
                // is absent.
                DeleteOutErrFiles();
                WriteCommands(readAllCommandsFromFile(fileLocation));
            }
            catch (Exception e)
            {
                // Any failure, such as a missing file or a bad XML setting, only prints its
                // message; the finally block still writes whatever results were collected.
                Console.WriteLine(e.Message);
            }
            finally
            {
                try
                {
                    // WriteAllLines overwrites, so a run that failed before any command leaves
                    // three empty files.
                    WriteResultToFile(outFileLocation, errFileLocation, resFileLocation);
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex.Message);
                }
            }
        }

        /// <summary>
        /// Opens the port, sends the lines in order and appends one entry per line to all three
        /// result lists, then closes the port.
        /// </summary>
        private static void WriteCommands(String[] commands)
        {
            Ecr ecr = new Ecr(serialPort, baudRate);
            ecr.OpenPort();
            EcrResult commandResult = null;

            foreach (String command in commands)
            {
                // Lines shorter than two characters are not sent; they add an empty entry to every
                // list to keep the files aligned.
                if (command.Length >= 2)
                {
                    String data = "";
                    // Everything from index 2 on is data, so a two-character line sends an empty
                    // string; e.g. "xAhello" sends the byte for 'A' with data "hello".
                    if (command.Length > 2)
                    {
                        data = command.Substring(2);
                    }

                    if (translate)
                    {
                        commandResult = ecr.WriteCommand(
                            EcrTranslator.ConvertCp1251CharToByte(command[1]),
                            EcrTranslator.ConvertCp1251ToCyrillicByteArray(data));
                    }
                    else
                    {
                        commandResult = ecr.WriteCommand(
                            EcrTranslator.ConvertCp1251CharToByte(command[1]),
                            data);
                    }

                    // The break comes before the failing result is recorded, so no result file
                    // gets a line for that command.
                    if (stopOnFail && commandResult.ResultStatus != EcrResultStatus.STATUS_OK)
                    {
                        break;
                    }

                    // An empty Data array still adds an empty line to keep alignment.
                    if (commandResult.Data.Length > 0)
                    {
                        outFileText.Add(EcrTranslator.ConvertByteArrayToCp1251String(commandResult.Data));
                    }
                    else
                    {
                        outFileText.Add("");
                    }

                    // Only the first six Status values are written, joined by ", "; a shorter
                    // Status array gives an empty line.
                    if (commandResult.Status.Length >= 6)
                    {
                        errFileText.Add(
                            commandResult.Status[0].ToString() + ", " +
                            commandResult.Status[1].ToString() + ", " +
                            commandResult.Status[2].ToString() + ", " +
                            commandResult.Status[3].ToString() + ", " +
                            commandResult.Status[4].ToString() + ", " +
                            commandResult.Status[5].ToString());
                    }
                    else
                    {
                        errFileText.Add("");
                    }

                    // Each line holds the integer value of ResultStatus, a comma, and the enum
                    // name.
                    resFileText.Add(((int)commandResult.ResultStatus).ToString() + ", " + commandResult.ResultStatus);
                }
                else
                {
                    outFileText.Add("");
                    errFileText.Add("");
                    resFileText.Add("");
                }
            }
            ecr.ClosePort();
        }

        private static String GetFileLocation(String fileName)
        {
            // E.g. current directory /data with "ecrprint.in" gives "/data/ecrprint.in".
            return Directory.GetCurrentDirectory() + Path.DirectorySeparatorChar + fileName;
        }

        private static void CheckIfFileExists(String fileLocation)
        {
            if (!File.Exists(fileLocation))
            {
                throw new FileNotFoundException("File not found - " + fileLocation);
            }
        }

        private static String[] readAllCommandsFromFile(String fileLocation)
        {
            // Each line of the file becomes one command for WriteCommands.
            return File.ReadAllLines(fileLocation, cp1251Encoding);
        }

        /// <summary>
        /// Writes each list as one line per entry, replacing any existing file.
        /// </summary>
        private static void WriteResultToFile(String outFileLocation, String errFileLocation, String resFileLocation)
        {
            File.WriteAllLines(outFileLocation, outFileText.ToArray(), cp1251Encoding);
            File.WriteAllLines(errFileLocation, errFileText.ToArray(), cp1251Encoding);
            File.WriteAllLines(resFileLocation, resFileText.ToArray(), cp1251Encoding);
        }

        private static String GetVersion()
        {
            if (VERSION != null)
            {
                return VERSION.Major.ToString() + "."
                    + VERSION.Minor.ToString() + "."
                    + VERSION.Build.ToString() + "."
                    + VERSION.Revision.ToString();
            }
            return "Invalid version";
        }

        private static void DeleteOutErrFiles()
        {
            File.Delete(outFileLocation);
            File.Delete(errFileLocation);
            File.Delete(resFileLocation);
        }

        private static void ReadXmlSettings()
        {
            XmlDocument xDoc = new XmlDocument();
            // Load throws on a missing or malformed file, and Main's catch reports it.
            xDoc.Load(xmlLocation);

            XmlNode xPort = xDoc.SelectSingleNode("/setup/port");
            // The port and speed nodes are required; a missing node raises InvalidXmlSetting with
            // the value "does not exists".
            if (xPort == null) { throw new InvalidXmlSetting("/setup/port", "does not exists"); }
            serialPort = xPort.InnerText;

            XmlNode xSpeed = xDoc.SelectSingleNode("/setup/speed");
            if (xSpeed == null) { throw new InvalidXmlSetting("/setup/speed", "does not exists"); }
            String speedString = xSpeed.InnerText;

            // A speed that int.Parse rejects, such as "9,600" or empty text, is rethrown as
            // InvalidXmlSetting carrying the raw text.
            try
            {
                baudRate = int.Parse(speedString);
            }
            catch (Exception)
            {
                throw new InvalidXmlSetting("/setup/speed", speedString);
            }

            XmlNode xStopOnFail = xDoc.SelectSingleNode("/setup/stopOnFail");
            if (xStopOnFail != null)
            {
                // Only the exact text "true" enables it; "True" leaves it false, and an absent
                // node keeps the default false.
                stopOnFail = "true".Equals(xStopOnFail.InnerText);
            }

            XmlNode xFileName = xDoc.SelectSingleNode("/setup/defaultInputFileName");
            if (xFileName != null)
            {
                fileName = xFileName.InnerText;
                // An empty name is rejected; otherwise the input path is rebuilt in the current
                // directory.
                if (fileName.Equals("")) { throw new InvalidXmlSetting("/setup/defaultInputFileName", fileName); }

                fileLocation = GetFileLocation(fileName);
            }
        }

        private static void ReadSettingsFromArguments(String[] args)
        {
            // Only the first argument is used, taken as given, so a relative path resolves against
            // the current directory; further arguments are ignored.
            if (args != null && args.Length >= 1)
            {
                fileLocation = args[0];
            }
        }
    }
}
