<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("daldelio.Tests")>
