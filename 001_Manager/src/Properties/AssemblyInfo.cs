using System.Runtime.CompilerServices;

// The tests drive the screens' view models where they hand over to Core.
[assembly: InternalsVisibleTo("Tests")]
