using System;
using System.Reflection;
using System.Security.Policy;

/// <summary>
/// Creates a separate AppDomain, calls into a loaded assembly through a proxy, and always unloads
/// the domain again.
/// </summary>
public class DomainAssemblyLoader
{
    public static void LoadAndUnloadAssembly(string assemblyPath)
    {
        // Erstellen Sie eine benutzerdefinierte AppDomain
        AppDomainSetup setup = new AppDomainSetup
        {
            ApplicationBase = AppDomain.CurrentDomain.BaseDirectory
        };

        // Erstellen Sie die AppDomain
        AppDomain appDomain = AppDomain.CreateDomain("TemporaryDomain", null, setup);

        // The finally block unloads the domain even when creating the proxy or the call throws, so
        // anything loaded in it does not stay in this process.
        try
        {
            // Laden Sie das Assembly in der neuen AppDomain
            AssemblyLoaderProxy proxy = (AssemblyLoaderProxy)appDomain.CreateInstanceAndUnwrap(
                typeof(AssemblyLoaderProxy).Assembly.FullName,
                typeof(AssemblyLoaderProxy).FullName);

            // Rufen Sie eine Methode im geladenen Assembly auf
            string result = proxy.LoadAndInvoke(assemblyPath, "Namespace.MyClass", 42, "Hello, world!");
            // Result can be null when the type name is not found in the loaded assembly.
            Console.WriteLine(result);
        }
        finally
        {
            // Entladen Sie die AppDomain
            AppDomain.Unload(appDomain);
        }
    }
}
public class MyClass : IMyInterface
{
    public string MyMethod(int number, string message)
    {
        return $"Number: {number}, Message: {message}";
    }
}

/// <summary>
/// Derives from MarshalByRefObject so the caller gets a proxy and the work runs inside the other
/// domain rather than in the caller's.
/// </summary>
public class AssemblyLoaderProxy : MarshalByRefObject
{
    public string LoadAndInvoke(string assemblyPath, string typeName, int number, string message)
    {
        // Laden Sie das Assembly
        Assembly assembly = Assembly.Load(AssemblyName.GetAssemblyName(assemblyPath));

        // Ermitteln Sie den Typ im Assembly
        Type type = assembly.GetType(typeName);

        // A missing type yields null instead of an exception; a type that does not implement
        // IMyInterface throws an InvalidCastException on the cast below.
        if (type != null )  
        {
            // Instanzieren Sie die Klasse als die Schnittstelle
            IMyInterface myClass = (IMyInterface)Activator.CreateInstance(type);

            // Rufen Sie eine Methode im Assembly auf
            return myClass.MyMethod(number, message);
        }
        return null;
    }
}
