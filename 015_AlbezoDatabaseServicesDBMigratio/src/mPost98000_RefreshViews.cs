/*
 * Refreshes the metadata of each SQL view named, one per line, in an embedded text resource by
 * running SP_REFRESHVIEW on it in file order. Down does nothing.
 */
using FluentMigrator;
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Text;

namespace Albezo.DatabaseServices.DBMigrations
{

    [Tags("PostMigration")]
    [PostMigration(98000)]
    public class mPost98000_RefreshViews : Migration
        {
            public mPost98000_RefreshViews()
            {
            }

            public override void Down()
            {
            }

            public override void Up()
            {
                Assembly thisAssembly = this.GetType().Assembly;

                var views = new List<string>();
                using (Stream stream = thisAssembly.GetManifestResourceStream("Albezo.DatabaseServices.DBMigrations.Templates.ViewDependencyList.txt"))
                {
                    // A missing resource gives a null stream, so the migration ends without
                    // refreshing anything.
                    if (stream == null)
                        return;
                    using (StreamReader reader = new StreamReader(stream, Encoding.Default))
                    {
                        string line;
                        while ((line = reader.ReadLine()) != null)
                            views.Add(line);
                    }
                }

                // Quotes inside a name are doubled to keep the literal intact, so a'b is sent as
                // 'a''b'. Blank lines are passed through as they are.
                foreach (string view in views)
                    Execute.Sql("EXEC SP_REFRESHVIEW '" + view.Replace("'", "''") + "'");
            }

        }
}
