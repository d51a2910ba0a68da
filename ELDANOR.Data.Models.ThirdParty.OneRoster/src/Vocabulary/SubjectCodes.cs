/*
 * Reads a CSV file into a static map from each first-column code to the second-column subject
 * name.
 */
using System;
using System.IO;
using System.Collections.Generic;
using CsvHelper;

namespace ELDANOR.Data.Models.ThirdParty.OneRoster.Vocabulary
{
    [Serializable]
    public class SubjectCodes
    {
        /// <summary>
        /// Null until Initialize runs; each call replaces it with a fresh map.
        /// </summary>
        public static Dictionary<string, string> SubjectMap;
        public static void Initialize()
        {
            SubjectMap = new Dictionary<string, string>();
            // The relative path is resolved against the process's current working directory.
            using (StreamReader reader = new StreamReader("Vocabulary/sced-v4.csv"))
            {
                CsvHelper.CsvReader csvReader = new CsvHelper.CsvReader(reader);
                while (csvReader.Read())
                {
                    string sced4id = csvReader.GetField<string>(0);
                    string subjectName = csvReader.GetField<string>(1);
                    // Add throws on a repeated code, so a duplicate row stops the load.
                    SubjectMap.Add(sced4id, subjectName);
                }
            }
        }
    }
}
