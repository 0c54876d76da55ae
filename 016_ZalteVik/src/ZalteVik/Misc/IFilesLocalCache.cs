/*
 * Declares a path-keyed local file store that can look up, save and delete stream contents.
 */
namespace ZalteVik.Misc
{
    using System.IO;
    using System.Threading;
    
    internal interface IFilesLocalCache
    {
        bool TryGetFile(string path, out Stream fileStream);
        void SaveFile(string path, Stream fileStream);
        void Delete(string path, CancellationToken cancellationToken);
    }
}
