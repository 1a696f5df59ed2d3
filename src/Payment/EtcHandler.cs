namespace Payment;
using System.Diagnostics;

using System.IO;

using Newtonsoft.Json;

using Newtonsoft.Json.Converters;

/// <summary>
/// Handles configuration file management by loading existing configurations or creating new ones.
/// </summary>
public static class EtcHandler<T> where T : class
{
    /// <summary>
    /// Loads a configuration file from etc directory or creates it if it doesn't exist.
    /// </summary>
    /// <param name="fileName">Optional configuration file name, defaults to type's FullName</param>
    /// <param name="config">Optional configuration instance to use when creating new file</param>
    /// <returns>Loaded or created configuration instance</returns>
    public static T LoadOrCreate(string? fileName = null, T? config = null)
    {
        // Configure JSON serializer to use string representation for enums
        StringEnumConverter converter = new ();

        // Get path to current executable directory
        var exeDirectory = ACL.Sys.Tools.ExeDirectory;

        // Construct and validate etc directory path
        var fileDirectory = Path.GetFullPath(Path.Combine(exeDirectory, "..", "etc"));
        // The folder is a sibling of the executable's folder, so an executable in /opt/app/bin
        // uses /opt/app/etc.
        if (!Directory.Exists (fileDirectory))
        {
            Debug.WriteLine ($"create etc dir {fileDirectory}");
            // CreateDirectory also creates any missing parent folders.
            Directory.CreateDirectory (fileDirectory);
        }

        // Determine configuration file name, defaulting to type name
        fileName ??= typeof (T).FullName;

        // Build complete path to configuration file
        var filePath = Path.Combine(fileDirectory, $"{fileName}.json");
        // A supplied config is used only when the file is absent. Otherwise the file's contents
        // replace it. With no fileName, the file is named after T's namespace-qualified name.
        if (!File.Exists (filePath))
        {
            // Create new configuration file with default or provided settings
            config ??= System.Activator.CreateInstance<T> ();
            // With no supplied config, T needs a public parameterless constructor.
            var json = JsonConvert.SerializeObject(config, Formatting.Indented, converter);
            File.WriteAllText (filePath, json);
            Debug.WriteLine ($"created config file {filePath}");
        }
        else
        {
            // Load existing configuration file
            Debug.WriteLine ($"load config file {filePath}");
            var json = File.ReadAllText (filePath);
            // The same converter is used so enum values written as names are read back.
            config = JsonConvert.DeserializeObject<T> (json, converter);
        }
        return config;
    }
}
