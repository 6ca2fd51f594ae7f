/*
 * Reads and writes locally stored JSON data under the folder in ApplicationPath, which must be
 * assigned before any method here runs. Widget files sit directly in that folder, one per user id.
 * Devices, events and system files sit in a subfolder named by a session id or license. Every path
 * goes through FixPath so separators match the running OS. Read and write failures are mapped to a
 * few types: missing or invalid paths become NoWidgetsFoundException or FileNotFoundException,
 * access and other I/O errors become UnauthorizedAccessException, and anything else, such as a
 * JSON error, becomes FileReadException or FileWriteException.
 */
using ObbeRio.Model.Dashboards;
using System;
using System.Threading.Tasks;
using Newtonsoft.Json;
using System.IO;
using ObbeRio.Model.Devices;

namespace ObbeRio.Model.Data.Local
{
    public class FileReadException : Exception
    {
        public FileReadException(string message) : base(message)
        {
        }

        public FileReadException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }

    public class FileWriteException : Exception
    {
        public FileWriteException()
        {
        }

        public FileWriteException(string message) : base(message)
        {
        }

        public FileWriteException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }

    public static class FileHelper
    {

        /// <summary>
        /// Root folder for every path built here. It has no default value, so it must be set before
        /// the first read or write.
        /// </summary>
        public static string ApplicationPath;

        const string SessionsFileName = "HSM_sessions.json";
        const string WidgetsFileName = "widgets.json";
        const string DevicesFileName = "devices.json";

        const string LogTag = "FileHelper";

        /// <summary>
        /// Fixes the / and \ errors in paths returning valid path for OS target
        /// </summary>
        /// <param name="fpath">The path to check.</param>
        /// <returns></returns>
        public static string FixPath(string fpath)
        {
            // On Unix every backslash becomes a slash and doubled slashes collapse, e.g.
            // app\sub//x.json becomes app/sub/x.json. Elsewhere the reverse happens, e.g.
            // C:/data//x.json becomes C:\data\x.json. Each Replace makes one left-to-right pass,
            // so a run of three separators still leaves two.
            if (System.Environment.OSVersion.Platform == System.PlatformID.Unix)
            {
                fpath = fpath.Replace("\\", "/");
                fpath = fpath.Replace("//", "/");
                fpath = fpath.Replace("\\/", "/");
                fpath = fpath.Replace("/\\", "/");
            }
            else
            {
                fpath = fpath.Replace("/", "\\");
                fpath = fpath.Replace("\\\\", "\\");
                fpath = fpath.Replace("\\/", "\\");
                fpath = fpath.Replace("/\\", "\\");
            }
            return fpath;
        }

        public static WidgetFile GetWidgetsFile(int UserId)
        {

            try
            {

                // Builds <ApplicationPath>/<UserId>widgets.json in the root folder, e.g. UserId 7
                // gives 7widgets.json.
                string filePath = FileHelper.FixPath(Path.Combine(ApplicationPath + "/", UserId.ToString() + WidgetsFileName));

                // A missing file is raised as DirectoryNotFoundException so it takes the same
                // catch below as an unreachable folder and ends as NoWidgetsFoundException.
                if (!File.Exists(filePath))
                {
                    throw new DirectoryNotFoundException();
                }

                // The true argument lets the reader choose the encoding from a byte order mark
                // when the file has one.
                using (var reader = new StreamReader(filePath, true))
                {
                    var widgetsFileString = reader.ReadToEnd();
                    var widgetFile = JsonConvert.DeserializeObject<WidgetFile>(widgetsFileString);
                    return widgetFile;
                }
            }
            catch (FileNotFoundException exception)
            {
                // These specific catches must stay ahead of the IOException catch.
                // FileNotFoundException, DirectoryNotFoundException and PathTooLongException
                // derive from IOException and would otherwise be reported as access errors.
                throw new NoWidgetsFoundException(exception);
            }
            catch (DirectoryNotFoundException exception)
            {
                throw new NoWidgetsFoundException(exception);
            }
            catch (ArgumentException exception)
            {
                throw new NoWidgetsFoundException(exception);
            }
            catch (NotSupportedException exception)
            {
                throw new NoWidgetsFoundException(exception);
            }
            catch (PathTooLongException exception)
            {
                throw new NoWidgetsFoundException(exception);
            }
            catch (System.Security.SecurityException exception)
            {
                // Security, general I/O and access failures all surface as
                // UnauthorizedAccessException, which keeps a locked or unreadable file distinct
                // from a missing one.
                throw new UnauthorizedAccessException("Cannot read file", exception);
            }
            catch (IOException exception)
            {
                throw new UnauthorizedAccessException("Cannot read file", exception);
            }
            catch (UnauthorizedAccessException exception)
            {
                throw new UnauthorizedAccessException("Cannot read file", exception);
            }
            catch (Exception exception)
            {
                // Last resort, reached mainly by JsonConvert failures on malformed content.
                // Exceptions thrown from the catches above are not caught again here.
                throw new FileReadException("Error reading saved widget data", exception);
            }
        }

        public static void SaveWidgetsFile(WidgetFile widgetFile, int UserId)
        {
            try
            {

                // Uses the same per-user path as GetWidgetsFile. The folder is not created here,
                // so ApplicationPath must already exist.
                string filePath = FileHelper.FixPath(Path.Combine(ApplicationPath + "/", UserId.ToString() + WidgetsFileName));

                Console.WriteLine("SaveWidgets file:" + filePath);

                // Serializing before the file is opened means a serialization failure leaves the
                // existing file untouched.
                var serializedWidgetsFile = JsonConvert.SerializeObject(widgetFile);

                // File.CreateText creates the file or truncates an existing one, so each save
                // replaces the whole file.
                using (StreamWriter writer = File.CreateText(filePath))
                {

                    writer.WriteLine(serializedWidgetsFile);
                }

            }
            catch (System.Security.SecurityException exception)
            {
                throw new UnauthorizedAccessException("Cannot write file", exception);
            }
            catch (IOException exception)
            {
                throw new UnauthorizedAccessException("Cannot write file", exception);
            }
            catch (UnauthorizedAccessException exception)
            {
                throw new UnauthorizedAccessException("Cannot write file", exception);
            }
            catch (Exception exception)
            {
                // Serialization errors and anything not caught above end as FileWriteException,
                // with the cause kept as InnerException.
                throw new FileWriteException("Error writing widgets data", exception);
            }
        }

        public static async Task<DevicesFile> GetDevicesFileAsync(string sessionId)
        {
            try
            {
                // Devices are kept in <ApplicationPath>/<sessionId>/devices.json.
                string sessionDir = FileHelper.FixPath(Path.Combine(ApplicationPath, sessionId));
                string devicesFilePath = FileHelper.FixPath(Path.Combine(sessionDir, DevicesFileName));

                if (!File.Exists(devicesFilePath))
                {
                    throw new DirectoryNotFoundException();
                }

                using (var reader = new StreamReader(devicesFilePath, true))
                {
                    string devicesFileString = await reader.ReadToEndAsync();
                    var devicesFile = JsonConvert.DeserializeObject<DevicesFile>(devicesFileString);
                    return devicesFile;
                }
            }
            catch (FileNotFoundException)
            {
                // Rethrown with a bare throw so the original stack trace is kept.
                throw;
            }
            catch (DirectoryNotFoundException exception)
            {
                // Missing files, missing folders and malformed paths all reach callers as
                // FileNotFoundException. Only the message is carried over; the original exception
                // is not attached as InnerException.
                throw new FileNotFoundException(exception.Message);
            }
            catch (ArgumentException exception)
            {
                throw new FileNotFoundException(exception.Message);
            }
            catch (NotSupportedException exception)
            {
                throw new FileNotFoundException(exception.Message);
            }
            catch (PathTooLongException exception)
            {
                throw new FileNotFoundException(exception.Message);
            }
            catch (System.Security.SecurityException exception)
            {
                throw new UnauthorizedAccessException("Cannot read file", exception);
            }
            catch (IOException exception)
            {
                throw new UnauthorizedAccessException("Cannot read file", exception);
            }
            catch (UnauthorizedAccessException exception)
            {
                throw new UnauthorizedAccessException("Cannot read file", exception);
            }
            catch (Exception exception)
            {
                throw new FileReadException("Error reading saved devices data", exception);
            }
        }

        public static async Task SaveDevicesFileAsync(string sessionId, DevicesFile devicesFile)
        {
            try
            {
                string sessionDir = FileHelper.FixPath(Path.Combine(ApplicationPath, sessionId));
                string devicesFilePath = FileHelper.FixPath(Path.Combine(sessionDir, DevicesFileName));

                var serializedDevicesFile = JsonConvert.SerializeObject(devicesFile);

                // Creates the session folder if needed, and is a no-op when it already exists, so
                // the first save for a new session succeeds. It runs after serialization, so a
                // serialization error creates no folder.
                Directory.CreateDirectory(sessionDir);

                using (StreamWriter writer = File.CreateText(devicesFilePath))
                {
                    await writer.WriteLineAsync(serializedDevicesFile);

                }
            }
            catch (System.Security.SecurityException exception)
            {
                throw new UnauthorizedAccessException("Cannot write file", exception);
            }
            catch (IOException exception)
            {
                throw new UnauthorizedAccessException("Cannot write file", exception);
            }
            catch (UnauthorizedAccessException exception)
            {
                throw new UnauthorizedAccessException("Cannot write file", exception);
            }
            catch (Exception exception)
            {
                throw new FileWriteException("Error writing devices data", exception);
            }
        }

        /// <summary>
        /// Each existence check looks in the subfolder named by license under ApplicationPath.
        /// File.Exists returns false rather than throwing for invalid or inaccessible paths, so
        /// these checks raise no exceptions of their own.
        /// </summary>
        public static bool DoesDeviceFileExist(string license)
        {
            string sessionDir = FileHelper.GetLocalFilePath(license);
            string devicesFilePath = FixPath(Path.Combine(sessionDir, DevicesFileName));

            return File.Exists(devicesFilePath);
        }

        public static bool DoesEventFileExist(string license)
        {
            string sessionDir = FileHelper.GetLocalFilePath(license);
            string eventsFilePath = FixPath(Path.Combine(sessionDir, "events.json"));
            return File.Exists(eventsFilePath);
        }


        public static bool DoesSystemFileExist(string license)
        {
            string sessionDir = FileHelper.GetLocalFilePath(license);
            string systemFilePath = FixPath(Path.Combine(sessionDir, "system.json"));
            return File.Exists(systemFilePath);
        }

        /// <summary>
        /// Looks for widgets.json inside the license folder, not the &lt;UserId&gt;widgets.json
        /// file in the root folder that GetWidgetsFile and SaveWidgetsFile use.
        /// </summary>
        public static bool DoesWidgetFileExist(string license)
        {
            string sessionDir = FileHelper.GetLocalFilePath(license);
            string widgetFilePath = FixPath(Path.Combine(sessionDir, WidgetsFileName));
            return File.Exists(widgetFilePath);
        }

        public static string GetLocalFilePath(string filename)
        {
            // The shown callers pass a license here and get back that folder's full path under
            // ApplicationPath, with separators fixed.
            return FixPath(Path.Combine(FileHelper.ApplicationPath, filename));
        }

        public static async Task<string> GetSystemFile(string license)
        {
            string systemPath = FileHelper.GetLocalFilePath(license);
            string filePath = FileHelper.FixPath(Path.Combine(systemPath, "system.json"));

            // There is no exception mapping here. A missing system.json surfaces as a plain
            // FileNotFoundException, and read errors pass through unchanged.
            if (!File.Exists(filePath))
            {
                throw new FileNotFoundException();
            }

            // Returns the raw JSON text and leaves parsing to the caller.
            return File.ReadAllText(filePath);

        }
    }
}
