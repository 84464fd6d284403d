using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("ObroVik.Tests")]
