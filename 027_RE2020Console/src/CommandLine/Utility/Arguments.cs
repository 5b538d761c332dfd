using System;
using System.Text.RegularExpressions;
using System.Collections.Specialized;

namespace RE2020_Console.CommandLine.Utility
{
    /// <summary>
    /// Parses -name, --name and /name options, each taking its value after '=' or from the next
    /// argument; an option with no value becomes "true".
    /// </summary>
    public class Arguments
    {
        // Variables
        StringDictionary Parameters;
        #pragma warning disable 8618
        // Constructor
        public Arguments(string[] Args)
        {
            // StringDictionary keys are case-insensitive, so "-WriteData" and "-writedata" fill
            // the same entry.
            Parameters = new StringDictionary();
            // Splitting into at most 3 parts keeps any later '=' inside the value: "/p=a=b" gives
            // "", "p", "a=b".
            Regex Spliter = new Regex(@"^-{1,2}|^/|=",RegexOptions.IgnoreCase|RegexOptions.Compiled);

            // Strips one optional quote at each end: "'--=nice=--'" becomes "--=nice=--".
            Regex Remover = new Regex(@"^['""]?(.*?)['""]?$",RegexOptions.IgnoreCase|RegexOptions.Compiled);

            string Parameter = null;

            string[] Parts;

            // Valid parameters forms:
            // {-,/,--}param{ ,=}((",')value(",'))
            // Examples: 
            // -param1 value1 --param2 /param3="Test-:-work" 
            //   /param4=happy -param5 '--=nice=--'
            foreach(string Txt in Args)
            {
                // Look for new parameters (-,/ or --) and a
                // possible enclosed value (=)
                Parts = Spliter.Split(Txt,3);
                switch(Parts.Length)
                {
                    // Found a value (for the last parameter 
                    // found (space separator))
                    case 1:
                        // A bare value with no option waiting for it is dropped.
                        if(Parameter != null)
                        {
                            // The first value given for a name wins; later duplicates are ignored.
                            if(!Parameters.ContainsKey(Parameter))
                            {
                                Parts[0] = Remover.Replace(Parts[0], "$1");
                                
                                Parameters.Add(Parameter, Parts[0]);
                            }
                            // Cleared so that a second bare value is not taken for the same name.
                            Parameter=null;
                        }
                        // else Error: no parameter waiting for a value (skipped)
                        break;
                    // Found just a parameter
                    case 2:
                        // The last parameter is still waiting. 
                        // With no value, set it to true.
                        if(Parameter!=null)
                        {
                            if(!Parameters.ContainsKey(Parameter)) 
                                Parameters.Add(Parameter, "true");
                        }
                        Parameter=Parts[1];
                        break;
                    // Parameter with enclosed value
                    case 3:
                        // The last parameter is still waiting. 
                        // With no value, set it to true.
                        if(Parameter!=null)
                        {
                            if(!Parameters.ContainsKey(Parameter)) 
                                Parameters.Add(Parameter, "true");
                        }
                        Parameter = Parts[1];
                        
                        // Remove possible enclosing characters (",')
                        if(!Parameters.ContainsKey(Parameter))
                        {
                            Parts[2] = Remover.Replace(Parts[2], "$1");
                            Parameters.Add(Parameter, Parts[2]);
                        }
                        Parameter=null;
                        break;
                }
            }
            // In case a parameter is still waiting
            if(Parameter!=null)
            {
                if(!Parameters.ContainsKey(Parameter)) 
                    Parameters.Add(Parameter, "true");
            }
        }

        // Retrieve a parameter value if it exists 
        public string this [string Param]
        {
            get 
            { 
                // Returns null for a name that was never given.
                return(Parameters[Param]); 
            }
        }
    }
}
