using System;
using System.Collections.Generic;
using Calvefen.Vision.Platform.Validation;
using FenviVel.CalvefenIntegration;
using Newtonsoft.Json.Linq;
using Xunit;

namespace FenviVel.Tests
{
    public class CalvefenTests
    {
        private const string Tracking = "Calvefen.Vision.Platform.Core.Tracking.{0}, Calvefen.Vision.Platform";

        [Fact]
        public void CreateObjectTaskFromTheAgentComesBackWithTheLoginsFailure()
        {
            string db = "Data Source=127.0.0.1;Initial Catalog=CalvefenCompany;User ID=calvefen;Password=calvefen;Connect Timeout=1";
            JObject response = AgentTests.PollOnce("[{ \"id\": \"3\", \"type\": \"calvefenCreateObject\", \"username\": \"admin\", \"password\": \"admin\", " +
                "\"companyConnectionString\": \"" + db + "\", \"commonConnectionString\": \"" + db + "\", \"objectType\": \"" + string.Format(Tracking, "NewSerialNumbers") +
                "\", \"method\": \"GetObject\", \"returnProperty\": \"Id\", \"arguments\": [], \"members\": [] }]")[0];

            // The login (Principal.LogIn) is the handler's first step: it reaches SQL Server at this machine, where none answers.
            Assert.Equal("3", (string)response["id"]);
            Assert.Contains("System.Data.SqlClient.SqlException", (string)response["error"]);
        }

        [Fact]
        public void PlatformObjectIsMadeByNameGivenItsMembersAndItsBrokenRulesReadBack()
        {
            string log = "";
            Type type = Type.GetType(string.Format(Tracking, "NewSerialNumbers"));
            object numbers = Handler.CreateObject(type, "GetObject",
                new[] { new Argument { ObjectType = "enum", Name = string.Format(Tracking, "TrackingCommon+TrackingType"), Value = "SerialAndLot" } }, ref log);
            Handler.AddMember(ref numbers, new Member { Name = "FirstNumberInSequence", ObjectType = "string", Value = "SN008" }, ref log);
            Handler.AddMember(ref numbers, new Member { Name = "NumberInSequence", ObjectType = "int", Value = "3" }, ref log);

            Assert.Equal("SN010", type.GetProperty("LastNumberInSequence").GetValue(numbers));
            // A method member sent without arguments, and one whose argument is null.
            Handler.AddMember(ref numbers, new Member { Name = "SerialNumbers", Method = "Last", Members = new Member[0] }, ref log);
            Assert.Contains("Created: SN010", log);
            Assert.False((bool)Handler.CallMembers(numbers, new[] { new Member { Method = "Equals", Arguments = new[] { new Argument { ObjectType = "null" } } } }, ref log));
            type.GetMethod("CheckRules", new[] { typeof(ValidationRuleState) }).Invoke(numbers, new object[] { ValidationRuleState.IncludingProcessing });
            BrokenRuleInfo rule = Assert.Single((List<BrokenRuleInfo>)type.GetMethod("GetBrokenRuleInfo").Invoke(numbers, null));
            Assert.Equal(Csla.Validation.RuleSeverity.Error, rule.Severity);
            Assert.Equal("Lot Number Id|New Serial Numbers|A lot number must be assigned", rule.PropertyName + "|" + rule.ObjectLevel + "|" + rule.Description);
        }
    }
}
