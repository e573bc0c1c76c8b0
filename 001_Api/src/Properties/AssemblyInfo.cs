using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("LannoRex.Api.Tests")]
