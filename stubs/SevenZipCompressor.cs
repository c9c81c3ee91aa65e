// Stand-in for SevenZipSharp's SevenZipCompressor (the package is not served here, and it needs the native
// 7-Zip library): only the members UploadScore calls. It writes a real zip archive through the framework's
// System.IO.Compression, one entry per file under the file's own name.
using System.IO;
using System.IO.Compression;

namespace SevenZip
{
    public enum OutArchiveFormat
    {
        Zip
    }

    public class SevenZipCompressor
    {
        public OutArchiveFormat ArchiveFormat { get; set; }

        public void CompressFiles(string archiveName, params string[] fileFullNames)
        {
            using (ZipArchive archive = ZipFile.Open(archiveName, ZipArchiveMode.Create))
            {
                foreach (string file in fileFullNames)
                {
                    archive.CreateEntryFromFile(file, Path.GetFileName(file));
                }
            }
        }
    }
}
