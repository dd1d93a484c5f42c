// Stand-in for the SevenZipSharp library (not served on NuGet): the members VelleTo's clsZip calls,
// doing the work through the 7-Zip command line program (`7z`, Debian's p7zip/7zip package).
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;

namespace SevenZip
{
    public enum OutArchiveFormat { SevenZip, Zip, GZip, BZip2, Tar, XZ }
    public enum CompressionMode { Create, Append }
    public enum CompressionMethod { Default, Copy, Deflate, Deflate64, BZip2, Lzma, Lzma2, Ppmd }
    public enum CompressionLevel { None = 0, Fast = 1, Low = 3, Normal = 5, High = 7, Ultra = 9 }

    public class SevenZipException : Exception
    {
        public SevenZipException(string message) : base(message) { }
    }

    public abstract class SevenZipBase
    {
        /// <summary>Path of the native 7z library; the command line program needs none.</summary>
        public static string LibraryPath { get; private set; }

        public static void SetLibraryPath(string libraryPath) { LibraryPath = libraryPath; }

        internal static string Caminho(string path) =>
            Path.DirectorySeparatorChar == '/' ? path.Replace('\\', '/') : path;

        internal static void Executar(IEnumerable<string> args)
        {
            var psi = new ProcessStartInfo("7z", string.Join(" ", args.Select(a => "\"" + a.Replace("\"", "\\\"") + "\"")))
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
                CreateNoWindow = true
            };
            using (var p = Process.Start(psi))
            {
                var saida = p.StandardOutput.ReadToEnd() + p.StandardError.ReadToEnd();
                p.WaitForExit();
                if (p.ExitCode != 0) throw new SevenZipException("7z terminou com código " + p.ExitCode + ": " + saida);
            }
        }
    }

    public class SevenZipCompressor : SevenZipBase
    {
        public OutArchiveFormat ArchiveFormat { get; set; } = OutArchiveFormat.SevenZip;
        public CompressionMode CompressionMode { get; set; } = CompressionMode.Create;
        public CompressionMethod CompressionMethod { get; set; } = CompressionMethod.Default;
        public CompressionLevel CompressionLevel { get; set; } = CompressionLevel.Normal;
        /// <summary>False stores each file by its name only.</summary>
        public bool DirectoryStructure { get; set; } = true;

        public void CompressFiles(string archiveName, params string[] fileFullNames) =>
            Compactar(archiveName, null, fileFullNames);

        public void CompressFilesEncrypted(string archiveName, string password, params string[] fileFullNames) =>
            Compactar(archiveName, password, fileFullNames);

        private void Compactar(string archiveName, string password, string[] arquivos)
        {
            var destino = Caminho(archiveName);
            if (CompressionMode == CompressionMode.Create && File.Exists(destino)) File.Delete(destino);
            var args = new List<string> { "a", "-t" + Formato(), "-mx=" + (int)CompressionLevel, "-y" };
            if (!string.IsNullOrEmpty(password)) args.Add("-p" + password);
            if (DirectoryStructure) args.Add("-spf2");
            args.Add(destino);
            args.AddRange(arquivos.Select(Caminho));
            Executar(args);
        }

        private string Formato()
        {
            switch (ArchiveFormat)
            {
                case OutArchiveFormat.Zip: return "zip";
                case OutArchiveFormat.GZip: return "gzip";
                case OutArchiveFormat.BZip2: return "bzip2";
                case OutArchiveFormat.Tar: return "tar";
                case OutArchiveFormat.XZ: return "xz";
                default: return "7z";
            }
        }
    }

    public class SevenZipExtractor : SevenZipBase, IDisposable
    {
        private readonly string _arquivo;
        private readonly string _senha;

        public SevenZipExtractor(string archiveFullName) : this(archiveFullName, null) { }

        public SevenZipExtractor(string archiveFullName, string password)
        {
            _arquivo = Caminho(archiveFullName);
            _senha = password;
        }

        public void ExtractArchive(string directory)
        {
            var args = new List<string> { "x", "-y", "-o" + Caminho(directory) };
            args.Add("-p" + (_senha ?? ""));
            args.Add(_arquivo);
            Executar(args);
        }

        public void Dispose() { }
    }
}
