/*
 * Calls a COM server method with a string and a struct passed by reference and prints what comes
 * back, then hands a managed IReversePInvoke object to a native export.
 */
using System;
using System.Runtime.InteropServices;
using MSDNCOMServerLib;

internal class ManagedClass : IReversePInvoke
{
    public void ManagedMethod(ref int nVal)
    {
        Console.WriteLine("ManagedMethod: " + nVal);
        // Because nVal is by ref, the caller sees 20 afterwards.
        nVal = 20;
        Console.WriteLine("ManagedMethod Value changed to: " + nVal);
    }

}

internal class Test
{
    [DllImport("MSDNCOMServer.dll", EntryPoint="MyNonCOMMethod")]
    static extern bool MyNonCOMMethod(IReversePInvoke ptr);
    /// <summary>
    /// Puts the main thread in a single-threaded apartment before the COM object is created.
    /// </summary>
    [STAThread]
    private static void Main()
    {
        String sArg1 = "Original String from Managed Client";
        MyTestStruct testStruct = default(MyTestStruct);
        testStruct.sName = "Original Structure from Managed Client";
        MyCOMServerClass server = new MyCOMServerClass();
        // Both arguments are by ref, so the next line prints whatever values the server left in
        // them.
        server.MyCOMServerMethod(ref sArg1, ref testStruct);
        Console.WriteLine("Param1: {0} Param2: {1} \n\n", sArg1, testStruct.sName);
        ManagedClass mc = new ManagedClass();
        // Native code can reach ManagedMethod through this interface reference.
        MyNonCOMMethod(mc);
    }
}
