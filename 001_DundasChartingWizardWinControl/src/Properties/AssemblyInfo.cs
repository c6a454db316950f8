using System.Runtime.CompilerServices;

// The CoolBarDock dictionary is internal; the suite's test project (assembly Tests) reaches it.
[assembly: InternalsVisibleTo("Tests")]
