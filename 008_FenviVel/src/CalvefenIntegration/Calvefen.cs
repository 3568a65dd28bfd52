using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Net.Sockets;
using System.Linq;
using Newtonsoft.Json.Linq;
using Calvefen.Vision.Platform.Security;
using Calvefen.Vision.Platform.Validation;
using System.Reflection;
using Csla;

namespace FenviVel.CalvefenIntegration
{
    /*
        Now we need to extend the base classes to contain the appropriate data here for your integration
    */
    [DataContract]
    public abstract class Task : FenviVel.Task
    {
        [DataMember(Name = "username")]
        public string Username { get; set; }

        [DataMember(Name = "password")]
        public string Password { get; set; }

        [DataMember(Name = "companyConnectionString")]
        public string CompanyConnectionString { get; set; }

        [DataMember(Name = "commonConnectionString")]
        public string CommonConnectionString { get; set; }
    }

    [DataContract]
    public class CreateObjectTask : Task
    {
        [DataMember(Name = "objectType")]
        public string ObjectType { get; set; }

        [DataMember(Name = "returnProperty")]
        public string ReturnProperty { get; set; }

        [DataMember(Name = "method")]
        public string Method { get; set; }


        [DataMember(Name = "arguments")]
        public Argument[] Arguments { get; set; }

        [DataMember(Name = "members")]
        public Member[] Members { get; set; }
    }

    public class CreateObjectTaskResponse : TaskResponse
    {
        public string identifier;
    }

    [DataContract]
    public class Argument
    {
        /*
            We can pass any primitive type back and forth between NINJAAutomate and FenviVel, with helper methods to deal with object types too.
            Handling non-primitive types is done by allowing two pieces of data, so you can specify an objectType of 'map'
            along with providing a Name, and then pass an array of Arguments to represent key and value, with each of those Arguments containing a name
            like key/value and then the values to go along with those names

            With this construct you could pass back a complex JSON object in a Task you construct nearly exactly from FenviVel to NINJAAutomate, since there's
            nothing special about NINJAAutomate itself, it just knows how to make the various method calls with a pre-determined architecture. That is,
            the reason you generally make a specific task, is not because NINJAAutomate/the routing knows how to handle the task, it's that the endpoint
            your integration is communicating with requires that task to be passed in a certain structure.
        */

        [DataMember(Name = "value")]
        public string Value { get; set; }

        [DataMember(Name = "name")]
        public string Name { get; set; }

        [DataMember(Name = "objectType")]
        public string ObjectType { get; set; }

        [DataMember(Name = "method")]
        public string Method { get; set; }

        [DataMember(Name = "arguments")]
        public Argument[] Arguments { get; set; }
    }

    [DataContract]
    public class Member
    {
        [DataMember(Name = "name")]
        public string Name { get; set; }

        [DataMember(Name = "method")]
        public string Method { get; set; }

        [DataMember(Name = "value")]
        public string Value { get; set; }

        [DataMember(Name = "objectType")]
        public string ObjectType { get; set; }

        [DataMember(Name = "members")]
        public Member[] Members { get; set; }

        [DataMember(Name = "arguments")]
        public Argument[] Arguments { get; set; }
    }

    public class Handler
    {
        public static void Connect(Task task)
        {
            if (!Principal.LogIn(task.Username, task.Password, task.CompanyConnectionString, task.CommonConnectionString))
            {
                throw new Exception(Principal.ErrorMessage);
            }
        }

        public static void Disconnect(Task task)
        {
            Principal.LogOut();
        }

        public static bool CanWriteProperty(ref object parentObject, Member member, ref string log)
        {
            List<object> passArguments = new List<object>();
            passArguments.Add(member.Name);
            passArguments.Add(false);

            return (bool)parentObject.GetType().GetMethod("CanWriteProperty", passArguments.Select(p => p.GetType()).ToArray()).Invoke(parentObject, passArguments.ToArray());
        }

        public static object CallMembers(object parentObject, Member[] members, ref string log)
        {
            if (members == null || members.Length == 0)
            {
                log = log + "\r\nNo Sub Members so returning: " + parentObject.ToString();
                return parentObject;
            }
            object returnObject = null;
            foreach (Member member in members)
            {
                if (member.Method != null)
                {
                    // This is handled in an odd way... because we can only pass out primitive types, the handler for the Member in this case will
                    // need to recursively iterate through the members on a Member to make them
                    // The only special case is to use method&name to just directly call that method on the object we have
                    object[] newArguments = MakeArguments(member.Arguments, ref log);

                    log = log + "\r\nCalling Method: " + member.Method + " on " + parentObject.GetType().ToString();
                    MethodInfo methodInfo = FindMethod(parentObject.GetType(), member.Method, newArguments, BindingFlags.Public | BindingFlags.Instance | BindingFlags.Static);
                    log = log + "\r\nGot Method: " + methodInfo.ToString();
                    log = log + "\r\nGot Arguments: " + newArguments.Length;
                    returnObject = methodInfo.Invoke(parentObject, newArguments.ToArray());
                    log = log + "\r\nRetrieved Value: " + returnObject.ToString();
                }
                else
                {
                    log = log + "\r\nGetting Property: " + member.Name + " on " + parentObject.GetType().ToString();
                    returnObject = parentObject.GetType().GetProperty(member.Name).GetValue(parentObject);
                }

                return CallMembers(returnObject, member.Members, ref log);
            }
            return returnObject;
        }

        public static object MakeValue(string objectType, string value)
        {
            switch (objectType)
            {
                case "string":
                    return value;
                case "null":
                    return null;
                case "bool":
                case "boolean":
                    return bool.Parse(value);
                case "integer":
                case "int":
                    return int.Parse(value);
                case "decimal":
                    return decimal.Parse(value);
                case "double":
                case "float":
                    return double.Parse(value);
                case "datetime":
                    return DateTime.Parse(value);
                default:
                    return value;
            }
        }

        // We wrote this recursively because it would work well for using Getters to get sub-properties
        // But we're going the opposite way, using Setters and cannot deal with objects that are in Collections because we don't know how to
        // Figure out the identifying information for fetching.
        public static object AddMember(ref object parentObject, Member member, ref string log)
        {
            if (member.ObjectType != null)
            {
                // We need to examine the object type because it may be that we need to figure out how to 'make' an object somehow
                // This will be the case for sub-objects or enums or other special types. When the type isn't one of those we'll very well assume
                // that it's just a primitive type and we can set it directly.
                log = log + "\r\nSetting Property: " + member.Name + " with value " + member.Value;

                // We need to figure out if we can write this property. If we can't, skip it
                if (!CanWriteProperty(ref parentObject, member, ref log))
                {
                    return parentObject;
                }
                switch (member.ObjectType)
                {
                    case "null":
                    case "bool":
                    case "boolean":
                    case "integer":
                    case "int":
                    case "decimal":
                    case "double":
                    case "float":
                    case "datetime":
                    case "string":
                        // We have a primitive type here - it could be a special case where it's in a sub-type, in which case we need to make it, otherwise
                        // we can make a passable primitive type by a deep-copy
                        parentObject.GetType().GetProperty(member.Name).SetValue(parentObject, MakeValue(member.ObjectType, member.Value));
                        break;
                    case "member":
                        // In this case we have to call Member myself, because potentially I've invoked a comparison on the Member itself, and I need to do the comparison
                        // here instead of running into unexpected sorting behavior further down
                        object valueToSet = CallMembers(parentObject, member.Members, ref log);

                        log = log + "\r\nMember Value: " + valueToSet.ToString();
                        if (member.Value != null)
                        {
                            object memberValue = valueToSet.GetType().GetMethod("Parse", BindingFlags.Static | BindingFlags.Public, null, CallingConventions.Any, new Type[] { typeof(string) }, null).Invoke(null, new Object[] { member.Value });
                            log = log + "\r\nComparison: " + member.Method + " Value: " + valueToSet.ToString();
                            switch (member.Method)
                            {
                                case "compare_highest":
                                    valueToSet = Comparer.DefaultInvariant.Compare(valueToSet, memberValue) > 0 ? valueToSet : memberValue;
                                    break;
                                case "compare_lowest":
                                    valueToSet = Comparer.DefaultInvariant.Compare(valueToSet, memberValue) < 0 ? valueToSet : memberValue;
                                    break;
                            }
                            log = log + "\r\nAfter Comparisons: " + valueToSet.ToString();
                        }
                        log = log + "\r\nUsing Value: " + valueToSet.ToString();
                        parentObject.GetType().GetProperty(member.Name).SetValue(parentObject, valueToSet);
                        break;
                    default:
                        // Other types like enums are not set here
                        break;
                }
            }
            else if ("" != member.Method && member.Method != null && "" != member.Name && member.Name != null)
            {
                // At this point, we have a method to call, and the method is on the object itself
                // We will then have to recursively call that call and any future calls on it to get the result we're looking for


                object[] newArguments = MakeArguments(member.Arguments, ref log);

                log = log + "\r\nAdding Member: " + member.Name + " with method " + member.Method + " with arguments " + newArguments.ToString();
                Type[] types = newArguments.Select(p => p == null ? typeof(object) : p.GetType()).ToArray();
                log = log + "\r\nCalling Method: " + member.Method + " with " + newArguments.Length + " arguments ";

                PropertyInfo lineItemRecordheaderProp = parentObject.GetType().GetProperty(member.Name);
                log = log + "\r\nProperty: " + lineItemRecordheaderProp.ToString();

                Type lineItemRecordheaderType = lineItemRecordheaderProp.PropertyType;
                log = log + "\r\nLine Type: " + lineItemRecordheaderType.ToString();
                log = log + "\r\nArgument Types: " + types.ToString();
                MethodInfo methodInfo = FindMethod(lineItemRecordheaderType, member.Method, newArguments, BindingFlags.Public | BindingFlags.Instance | BindingFlags.Static);
                log = log + "\r\nMethod: " + methodInfo.ToString();

                object rtn = methodInfo.Invoke(lineItemRecordheaderProp.GetValue(parentObject), newArguments);
                log = log + "\r\nCreated: " + rtn.ToString();
                foreach (Member subMember in member.Members)
                {
                    log = log + "\r\nCalling: " + rtn.ToString() + "." + subMember.ToString();
                    AddMember(ref rtn, subMember, ref log);
                }
            }
            else if ("" != member.Name && member.Name != null)
            {
                // This is a reference to an object, in which case we still have to parse its members relative to that object
                log = log + "\r\nAdding Member: " + member.Name;
                object rtn = parentObject.GetType().GetProperty(member.Name).GetValue(parentObject);
                foreach (Member subMember in member.Members)
                {
                    log = log + "\r\nCalling: " + rtn.ToString() + "." + subMember.ToString();
                    AddMember(ref rtn, subMember, ref log);
                }
            }

            return parentObject;
        }

        // The method of that name taking these arguments. A null argument has no type to look up by,
        // so then the first method whose parameters can each take its argument is used.
        private static MethodInfo FindMethod(Type type, string name, object[] args, BindingFlags flags)
        {
            if (!args.Contains(null))
            {
                return type.GetMethod(name, flags, null, CallingConventions.Any, args.Select(p => p.GetType()).ToArray(), null);
            }
            return type.GetMethods(flags).FirstOrDefault(m => m.Name == name && m.GetParameters().Length == args.Length
                && m.GetParameters().Select((p, i) => args[i] == null
                    ? (!p.ParameterType.IsValueType || Nullable.GetUnderlyingType(p.ParameterType) != null)
                    : p.ParameterType.IsAssignableFrom(args[i].GetType())).All(ok => ok));
        }

        public static object[] MakeArguments(Argument[] arguments, ref string log)
        {
            List<object> passedArguments = new List<object>();
            if (arguments != null)
            {
                foreach (Argument argument in arguments)
                {
                    log = log + "\r\nAdding Argument: " + argument.ObjectType + " Name: " + argument.Name + " with value: " + argument.Value;
                    switch (argument.ObjectType)
                    {
                        case "null":
                            passedArguments.Add(null);
                            break;
                        case "enum":
                            passedArguments.Add(Enum.Parse(System.Type.GetType(argument.Name), argument.Value));
                            break;
                        case "bool":
                        case "boolean":
                            passedArguments.Add(bool.Parse(argument.Value));
                            break;
                        case "integer":
                        case "int":
                            passedArguments.Add(int.Parse(argument.Value));
                            break;
                        case "decimal":
                            passedArguments.Add(decimal.Parse(argument.Value));
                            break;
                        case "double":
                        case "float":
                            passedArguments.Add(double.Parse(argument.Value));
                            break;
                        case "datetime":
                            passedArguments.Add(DateTime.Parse(argument.Value));
                            break;
                        case "string":
                            passedArguments.Add(argument.Value);
                            break;
                        default:
                            // We need to get the arguments required to build this object, and then build that object
                            object[] newArguments = MakeArguments(argument.Arguments, ref log);

                            log = log + "\r\nCalling " + argument.ObjectType + "." + argument.Method + "(";
                            foreach (object arg in newArguments)
                            {
                                if (arg == null)
                                {
                                    log = log + "null ";
                                }
                                else
                                {
                                    log = log + arg.ToString() + " ";
                                }
                            }
                            log = log + ")";
                            Type argumentType = Type.GetType(argument.ObjectType);

                            object item = FindMethod(argumentType, argument.Method, newArguments, BindingFlags.Static | BindingFlags.Public | BindingFlags.FlattenHierarchy).Invoke(null, newArguments);
                            passedArguments.Add(item);
                            break;
                    }
                }
            }
            return passedArguments.ToArray();
        }

        public static object CreateObject(System.Type newObjectType, string method, Argument[] arguments, ref string log)
        {
            object[] newArguments = MakeArguments(arguments, ref log);

            log = log + "\r\nCalling " + newObjectType.ToString() + "." +method + "(";
            foreach(object arg in newArguments)
            {
                if(arg == null)
                {
                    log = log + "null ";
                } else
                {
                    log = log + arg.ToString() + " ";
                }
            }
            log = log + ")";
            MethodInfo methodInfo = null;
            try
            {
                methodInfo = newObjectType.GetMethod(method,
                    BindingFlags.Static | BindingFlags.Public | BindingFlags.FlattenHierarchy);
            } catch (System.Reflection.AmbiguousMatchException)
            {
                methodInfo = FindMethod(newObjectType, method, newArguments,
                 BindingFlags.Static | BindingFlags.Public | BindingFlags.FlattenHierarchy);
            }
            return methodInfo.Invoke(null, newArguments);
        }

        public static void ProcessCreateObjectTasks(CreateObjectTask[] calvefenCreateObjectTasks, string host, string key)
        {
            for (int i = 0; i < calvefenCreateObjectTasks.Length; i++)
            {
                CreateObjectTask calvefenCreateObjectTask = calvefenCreateObjectTasks[i];
                string log = "calvefenCreateObjectTask " + calvefenCreateObjectTask.ID;
                CreateObjectTaskResponse response = new CreateObjectTaskResponse();
                response.id = calvefenCreateObjectTask.ID;
                response.type = calvefenCreateObjectTask.Type;

                try
                {
                    log = log + "\r\nConnecting";
                    Connect(calvefenCreateObjectTask);
                    Type newObjectType = System.Type.GetType(calvefenCreateObjectTask.ObjectType);

                    // Initialize a new similar to new VendorBill();
                    object newObject = CreateObject(newObjectType, calvefenCreateObjectTask.Method, calvefenCreateObjectTask.Arguments, ref log);
                    if (calvefenCreateObjectTask.Members != null)
                    {
                        foreach (Member member in calvefenCreateObjectTask.Members)
                        {
                            log = log + "\r\nCalling: " + newObject.ToString() + member.ToString();
                            newObject = AddMember(ref newObject, member, ref log);

                        }
                    }

                    List<object> passArguments1 = new List<object>();
                    passArguments1.Add(ValidationRuleState.IncludingProcessing);
                    MethodInfo methodInfoValidate = newObjectType.GetMethod("CheckRules", passArguments1.Select(p => p.GetType()).ToArray());

                    PropertyInfo processableProp = newObjectType.GetProperty("IsProcessable");
                    PropertyInfo isValidProp = newObjectType.GetProperty("IsValid");

                    if (null != methodInfoValidate)
                    {
                        methodInfoValidate.Invoke(newObject, passArguments1.ToArray());
                    }

                    // This one appears to be a feature of rules only
                    bool isProcessable = false;
                    bool isValid = false;
                    MethodInfo brokenRuleInfoMethod = newObjectType.GetMethod("GetBrokenRuleInfo");
                    brokenRuleInfoMethod.Invoke(newObject, null);
                    if (null != processableProp)
                    {
                        isProcessable = (bool)processableProp.GetValue(newObject);
                    }
                    if (null != isValidProp)
                    {
                        isValid = (bool)isValidProp.GetValue(newObject);
                    }
                    // We Process when the object is processable, otherwise we Save when it is valid
                    if (isProcessable)
                    {
                        newObject = newObjectType.GetMethod("Process").Invoke(newObject, null);
                        log = log + "\r\nTrying to get Property - " + calvefenCreateObjectTask.ReturnProperty;
                        response.identifier = newObjectType.GetProperty(calvefenCreateObjectTask.ReturnProperty).GetValue(newObject).ToString();
                        log = log + "\r\nFound return property value - " + response.identifier;

                    } else if (isValid)
                    {
                        // Then we call the save method
                        MethodInfo methodInfo = newObjectType.GetMethod("Save", new Type[0]);


                        // Check Rules
                        log += "\r\nChecking Rules";
                        string error = "";
                        List<BrokenRuleInfo> rules = (List<BrokenRuleInfo>)newObjectType.GetMethod("GetBrokenRuleInfo").Invoke(newObject, null);
                        if (rules.Count > 0)
                        {
                            log = log + "\r\nPossible Issues: " + rules.Count;
                        }
                        foreach (BrokenRuleInfo ruleInfo in (List<BrokenRuleInfo>)newObjectType.GetMethod("GetBrokenRuleInfo").Invoke(newObject, null))
                        {
                            if (ruleInfo.Severity == Csla.Validation.RuleSeverity.Error)
                            {
                                error = error + "Error: " + ruleInfo.PropertyName + " is broken on object " + ruleInfo.ObjectLevel + " because " + ruleInfo.Description + "\r\n";
                                log = log + "Error: " + ruleInfo.PropertyName + " is broken on object " + ruleInfo.ObjectLevel + " because " + ruleInfo.Description + "\r\n";
                            }
                        }
                        if ("" != error)
                        {
                            throw new Exception("Validation Issues: " + error);
                        }

                        newObject = methodInfo.Invoke(newObject, null);
                        log = log + "\r\nTrying to get Property - " + calvefenCreateObjectTask.ReturnProperty;
                        response.identifier = newObjectType.GetProperty(calvefenCreateObjectTask.ReturnProperty).GetValue(newObject).ToString();
                        log = log + "\r\nFound return property value - " + response.identifier;
                    } else
                    {
                        // Else: add a log, parse the rules problems and then throw an exception

                        string error = "";
                        log += "\r\nNot Valid";
                        List<BrokenRuleInfo> rules = (List<BrokenRuleInfo>)newObjectType.GetMethod("GetBrokenRuleInfo").Invoke(newObject, null);
                        foreach (BrokenRuleInfo ruleInfo in (List<BrokenRuleInfo>)newObjectType.GetMethod("GetBrokenRuleInfo").Invoke(newObject, null))
                        {
                            if (ruleInfo.Severity == Csla.Validation.RuleSeverity.Error)
                            {
                                error = error + "Error: " + ruleInfo.PropertyName + " is broken on object " + ruleInfo.ObjectLevel + " because " + ruleInfo.Description + "\r\n";
                            }
                        }
                        foreach (BrokenRuleInfo ruleInfo in (List<BrokenRuleInfo>)newObjectType.GetMethod("GetBrokenRuleInfo").Invoke(newObject, null))
                        {
                            if (ruleInfo.Severity == Csla.Validation.RuleSeverity.Warning)
                            {
                                error = error + "Warning: " + ruleInfo.PropertyName + " is broken on object " + ruleInfo.ObjectLevel + " because " + ruleInfo.Description + "\r\n";
                            }
                        }
                        if ("" != error) { throw new Exception("Validation Issues: " + error); }
                        throw new Exception("Could not determine why object was invalid");
                    }

                    // Disconnect/Logout of Calvefen
                    Disconnect(calvefenCreateObjectTask);
                }
                catch (Exception ex)
                {
                    log = log + "\r\n Exception - " + ex.ToString();
                    response.error = ex.ToString();
                }

                // Send a response back to the Poller
                Poller.SendResponse(calvefenCreateObjectTask, response, host, key);

                // Log things..
                Logger.Log(log);
            }
        }

    }


}
