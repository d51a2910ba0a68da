/*
 * Attributes that attach allowed programs, license types or user types to any code element. Each
 * one stores the constructor's array unchanged in a property with a private setter.
 */
using System;
using System.Linq;
using ELDANOR.Common;
using ELDANOR.Licenses;

namespace ELDANOR.EnumAttributes
{
    [AttributeUsage(AttributeTargets.All)]
    public class AllowedELDANORProgramsAttribute : System.Attribute
    {
        public ELDANORPrograms[] EldanorProgram { get; private set; }
        /// <summary>
        /// Uses params, so programs can be listed directly without writing an array.
        /// </summary>
        public AllowedELDANORProgramsAttribute(params ELDANORPrograms[] eldanorProgram)
        {
            this.EldanorProgram = eldanorProgram;
        }
    }

    [AttributeUsage(AttributeTargets.All)]
    public class AllowedLicenseTypeAttribute : System.Attribute
    {
        public LicenseTypes[] LicenseType { get; private set; }
        /// <summary>
        /// Takes a plain array, not params, so callers must write new LicenseTypes[] { ... }.
        /// </summary>
        public AllowedLicenseTypeAttribute(LicenseTypes[] licenseType)
        {
            this.LicenseType = licenseType;
        }
    }

    [AttributeUsage(AttributeTargets.All)]
    public class AllowedUserTypesAttribute : System.Attribute
    {
        public UserTypes[] UserTypes { get; private set; }
        public AllowedUserTypesAttribute(UserTypes[] UserTypes)
        {
            this.UserTypes = UserTypes;
        }
    }
}
