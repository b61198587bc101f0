// Plays Excel for ObtaTra.ClassKabucomN: creates the class as VBA's CreateObject does and calls the
// methods named on the command line late-bound, as a workbook's macro would, printing what they return.
//   ObtaTraExample METHOD ARG... [-- METHOD ARG...]
// Calls separated by "--" go to the same object (RestAPI_OrderMarginClose_AddClosePosition then
// RestAPI_OrderMarginClose). The token and API key are the method's own first arguments.
using System;
using System.Collections.Generic;
using Microsoft.VisualBasic;

class Program
{
    static int Main(string[] args)
    {
        if (args.Length == 0)
        {
            Console.Error.WriteLine("usage: ObtaTraExample METHOD ARG... [-- METHOD ARG...]");
            return 2;
        }
        object kabucom = Interaction.CreateObject("ObtaTra.ClassKabucomN");
        var call = new List<string>();
        foreach (string arg in args)
        {
            if (arg == "--")
            {
                Call(kabucom, call);
                call.Clear();
            }
            else
            {
                call.Add(arg);
            }
        }
        Call(kabucom, call);
        return 0;
    }

    static void Call(object kabucom, List<string> call)
    {
        object[] arguments = call.GetRange(1, call.Count - 1).ConvertAll(a => (object)a).ToArray();
        object result = Interaction.CallByName(kabucom, call[0], CallType.Method, arguments);
        if (result != null)
        {
            Console.WriteLine(result);
        }
    }
}
