/*
 * Base type for OneRoster errors, each able to write itself as JSON for a named operation.
 */
using System;
using Newtonsoft.Json;

namespace ELDANOR.Data.Models.ThirdParty.OneRoster.Exceptions
{
    public abstract class OneRosterException : Exception
    {
        public abstract void AsJson(JsonWriter writer, string operation);
    }
}
