using System;
using System.Reflection;

namespace Tools.Tests
{
    static class ProgramRunner
    {
        // Calls a console program's private static Main(string[]) the way the runtime starts it.
        public static void Main(Type program, params string[] args)
        {
            program.GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { args });
        }
    }
}
