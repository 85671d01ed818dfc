' The tests (tests/GaldeLio.Tests) call the project's Friend classes, such as OneMusicApi.Api.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("GaldeLio.Tests")>
