// Stands in for CSLA .NET (not served by any registry): written from the platform's callers.
// Csla.Security: NoAccessBehavior and the principal base class.
using System;
using System.Security.Principal;

namespace Csla.Security
{
    /// <summary>What a property get/set does when the user may not access it.</summary>
    public enum NoAccessBehavior { SuppressException, ThrowException }

    /// <summary>A principal that wraps an identity and answers role checks through it.</summary>
    [Serializable]
    public class BusinessPrincipalBase : IPrincipal
    {
        protected BusinessPrincipalBase(IIdentity identity) { Identity = identity; }

        public virtual IIdentity Identity { get; }

        public virtual bool IsInRole(string role) { return false; }
    }
}
