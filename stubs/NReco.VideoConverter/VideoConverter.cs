// Stand-in for NReco.VideoConverter (FFMpegConverter, ConvertSettings, ConvertLiveMediaTask): starts an ffmpeg found on disk and copies its output to a stream.
using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading;

namespace NReco.VideoConverter
{
    public class ConvertSettings
    {
        public string CustomInputArgs { get; set; }
        public string CustomOutputArgs { get; set; }
        public string VideoFrameSize { get; set; }
        public int? VideoFrameRate { get; set; }
    }

    public class FFMpegConverter
    {
        public string FFMpegToolPath { get; set; }
        public string FFMpegExeName { get; set; }

        public FFMpegConverter()
        {
            FFMpegToolPath = AppDomain.CurrentDomain.BaseDirectory;
            FFMpegExeName = Path.DirectorySeparatorChar == '\\' ? "ffmpeg.exe" : "ffmpeg";
        }

        public ConvertLiveMediaTask ConvertLiveMedia(string inputSource, string inputFormat, Stream outputStream, string outputFormat, ConvertSettings settings)
        {
            settings = settings ?? new ConvertSettings();
            var args = new StringBuilder("-y -loglevel error ");
            if (!string.IsNullOrEmpty(inputFormat)) args.Append("-f " + inputFormat + " ");
            if (!string.IsNullOrEmpty(settings.CustomInputArgs)) args.Append(settings.CustomInputArgs + " ");
            args.Append("-i \"" + inputSource + "\" ");
            if (!string.IsNullOrEmpty(outputFormat)) args.Append("-f " + outputFormat + " ");
            if (!string.IsNullOrEmpty(settings.VideoFrameSize)) args.Append("-s " + settings.VideoFrameSize + " ");
            if (settings.VideoFrameRate.HasValue) args.Append("-r " + settings.VideoFrameRate.Value + " ");
            if (!string.IsNullOrEmpty(settings.CustomOutputArgs)) args.Append(settings.CustomOutputArgs + " ");
            args.Append("-");
            return new ConvertLiveMediaTask(FindFFMpeg(), args.ToString(), outputStream);
        }

        // The tool folder first, then the PATH.
        private string FindFFMpeg()
        {
            string local = Path.Combine(FFMpegToolPath ?? "", FFMpegExeName);
            if (File.Exists(local)) return local;
            foreach (var dir in (Environment.GetEnvironmentVariable("PATH") ?? "").Split(Path.PathSeparator))
            {
                string p = Path.Combine(dir, FFMpegExeName);
                if (File.Exists(p)) return p;
            }
            throw new FileNotFoundException("Cannot find " + FFMpegExeName + " in " + FFMpegToolPath + " or on the PATH.", local);
        }
    }

    public class ConvertLiveMediaTask
    {
        private readonly string _exe;
        private readonly string _args;
        private readonly Stream _output;
        private Process _process;
        private Thread _copyThread;

        internal ConvertLiveMediaTask(string exe, string args, Stream output)
        {
            _exe = exe; _args = args; _output = output;
        }

        public void Start()
        {
            var psi = new ProcessStartInfo(_exe, _args)
            {
                UseShellExecute = false, CreateNoWindow = true,
                RedirectStandardInput = true, RedirectStandardOutput = true, RedirectStandardError = true
            };
            _process = Process.Start(psi);
            _process.ErrorDataReceived += (s, e) => { };
            _process.BeginErrorReadLine();
            _copyThread = new Thread(CopyOutput) { IsBackground = true, Name = "ffmpeg output" };
            _copyThread.Start();
        }

        private void CopyOutput()
        {
            var buf = new byte[65536];
            try
            {
                var stdout = _process.StandardOutput.BaseStream;
                int n;
                while ((n = stdout.Read(buf, 0, buf.Length)) > 0)
                    _output.Write(buf, 0, n);
            }
            catch (Exception) { }
        }

        // Asks ffmpeg to quit ('q' on its input); when forced, or when it does not quit in time, ends the process.
        public void _Stop(bool forceFFMpegQuit)
        {
            var p = _process;
            if (p == null) return;
            try
            {
                if (!p.HasExited)
                {
                    try { p.StandardInput.Write('q'); p.StandardInput.Close(); } catch (Exception) { }
                    if (!p.WaitForExit(forceFFMpegQuit ? 1000 : 10000)) p.Kill();
                }
            }
            catch (InvalidOperationException) { }
            if (_copyThread != null) _copyThread.Join(2000);
            p.Dispose();
            _process = null;
        }
    }
}
