/*
 * Provides one shared Computer and Application instance, each created once.
 */
namespace UpdateVB.My {
    internal static class MyProject {
        internal static MyComputer Computer { get; } = new MyComputer();

        internal static MyApplication Application { get; } = new MyApplication();
    }
}
