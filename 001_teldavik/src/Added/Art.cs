// Added: where the add-in's images and embedded resources are found. The image folder's name is hidden
// (ImageLoaderSource): an opaque token; the add-in ships blank placeholder images under that folder next to it.
using System;
using System.IO;
using System.Reflection;

namespace teldavik
{
    /// <summary>An image file the ribbon reads as a Uri and the progress bar as a stream.</summary>
    public sealed class ImageFile
    {
        public readonly string Path;

        public ImageFile(string path)
        {
            Path = path;
        }

        public static implicit operator Uri(ImageFile file) => new Uri(file.Path);

        public static implicit operator Stream(ImageFile file) => File.OpenRead(file.Path);
    }

    internal static class ImageLoaderSource
    {
        public static string j() => HiddenToken.Of(900001);
    }

    internal static class ImageLoader
    {
        /// <summary>The image <paramref name="file"/> of the image folder next to the add-in.</summary>
        public static ImageFile j(string folder, string file)
        {
            string name = file.Trim().TrimStart('\\', '/');
            return new ImageFile(System.IO.Path.Combine(AssemblyService.GetAssemblyPath(), folder, name));
        }
    }

    internal static class DefaultFileNameProvider
    {
        public static string j() => HiddenToken.Of(900002);
    }

    public static class AssemblyService
    {
        public static string GetAssemblyPath() => System.IO.Path.GetDirectoryName(typeof(AssemblyService).Assembly.Location);
    }

    public static class Addin
    {
        public static string AssetsFolder => System.IO.Path.Combine(AssemblyService.GetAssemblyPath(), "Assets");
    }

    /// <summary>Embedded resources of the add-in by file name.</summary>
    public static class ResourceStream
    {
        public static Stream Open(string name)
        {
            Assembly assembly = typeof(ResourceStream).Assembly;
            foreach (string resource in assembly.GetManifestResourceNames())
            {
                if (resource.EndsWith(name, StringComparison.OrdinalIgnoreCase))
                    return assembly.GetManifestResourceStream(resource);
            }
            return null;
        }
    }
}
