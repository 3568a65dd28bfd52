/*
 * Declares an empty Handler class whose only member is a parameterless constructor.
 */
using Calvefen.Vision.Platform;
using Calvefen.Vision.Platform.Core.Data;

namespace FenviVel.Brarerix
{
    public class Handler
    {
        public Handler() { }
    }
}
