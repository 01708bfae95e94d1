using System.Runtime.CompilerServices;

// The tests drive the archive job from the Core calls the job window hands over to.
[assembly: InternalsVisibleTo("Tests")]
