// Example: DebuggerExample <who> <when> sends "<who> arrived at <when>" to the debug output.
class Program
{
    static void Main(string[] args)
    {
        DebuggerSupport.Debugger.OutputDebugStringVarArg("{0} arrived at {1}", args[0], args[1]);
    }
}
