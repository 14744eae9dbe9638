// Stands in for SQL Server, which is not on these machines: as CREATE FUNCTION ... EXTERNAL NAME
// assembly.[class].method does, it loads the assembly, finds the static method, calls it with
// the arguments given as text and prints the value returned.
using System;
using System.Data.SqlTypes;
using System.Linq;
using System.Reflection;

public static class Program
{
    public static void Main(string[] args)
    {
        MethodInfo method = Assembly.Load(args[0]).GetType(args[1], true)
            .GetMethod(args[2], BindingFlags.Public | BindingFlags.Static);
        object[] values = method.GetParameters()
            .Select((p, i) => p.ParameterType == typeof(SqlString) ? (object)new SqlString(args[3 + i]) : args[3 + i])
            .ToArray();
        Console.WriteLine(method.Invoke(null, values));
    }
}
