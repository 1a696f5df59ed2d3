// Stand-in for the maker's ACL.Sys: program folder, plug-in loading and language names.
using System.Reflection;

namespace ACL.Sys;

public static class Tools
{
    public static string ExeDirectory => AppContext.BaseDirectory;
}

public static class PluginFactory
{
    /// <summary>Loads the assembly and creates one instance of each concrete public type that is a T.</summary>
    public static IEnumerable<T> CreateAllFromAssembly<T>(string path)
    {
        var assembly = Assembly.LoadFrom(path);
        return assembly.GetExportedTypes()
            .Where(t => typeof(T).IsAssignableFrom(t) && !t.IsAbstract && !t.IsInterface && t.GetConstructor(Type.EmptyTypes) != null)
            .Select(t => (T)Activator.CreateInstance(t)!)
            .ToArray();
    }
}

public enum Languages
{
    Unknown,
    English,
    German
}

public static class Local
{
    /// <summary>An English language name such as "German", in any case; anything else is Unknown.</summary>
    public static Languages ParseLanguage(string text)
        => Enum.TryParse<Languages>(text, true, out var language) && Enum.IsDefined(language) ? language : Languages.Unknown;
}
