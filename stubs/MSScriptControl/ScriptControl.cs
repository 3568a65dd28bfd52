// Stands in for the Microsoft Script Control (COM, ProgID MSScriptControl.ScriptControl).
// Only what the platform calls: Language and Eval. Eval evaluates the arithmetic expressions
// the tax boxes build (numbers, + - * /, parentheses); anything else throws, as the script
// engine would on an expression it cannot run.
using System;
using System.Data;

namespace MSScriptControl
{
    public class ScriptControl
    {
        public string Language { get; set; }

        public object Eval(string expression)
        {
            if (!string.Equals(Language, "VBSCRIPT", StringComparison.OrdinalIgnoreCase))
                throw new InvalidOperationException("Script language not set or not supported: " + Language);
            return new DataTable().Compute(expression, null);
        }
    }
}
