using System.Runtime.CompilerServices;

// The suite's test project (assembly Tests) reaches the form's script parsing.
[assembly: InternalsVisibleTo("Tests")]
