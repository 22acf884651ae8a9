/*
 * Supplies German (DEU) page texts through FluentMigrator, one migration class per text
 * identifier. Each Up builds one SQL statement by filling MigrationHelper.PageContentTemplate by
 * position with seven strings: the letter D, a numeric identifier, the language code, a further
 * number, a Unicode SQL literal, a second literal or the SQL keyword null, and a short English
 * note. The classes share no state. The runner applies them by the version in the Migration
 * attribute, not by their order in the file. Every Down throws, so none of them can be rolled
 * back.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
	/// <summary>
	/// The CPScript tag lets a runner given that tag select this group. The Migration version must
	/// be unique across the assembly. TransactionBehavior.None runs the statement outside a
	/// transaction, so a failure partway keeps whatever the SQL had already changed.
	/// </summary>
	[Tags("CPScript")]
	[Migration(20210924225645140, TransactionBehavior.None)]
	public class mPCID_D91678 : Migration
	{
		/// <summary>
		/// There is no reverse SQL for the written text, so a rollback that reaches this version
		/// throws NotSupportedException and stops there.
		/// </summary>
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			// The text goes in as an N'...' literal so that SQL Server keeps characters such as ä
			// and ß as Unicode. Because the literal is spliced straight into the SQL, any
			// apostrophe in new text must be doubled. The "null" argument is inserted unquoted, so
			// the second text slot gets SQL NULL rather than a four-letter string.
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "D", "91678", "DEU", "13", "N'Achtung: Ihre Nachricht erreicht uns außerhalb der in der SLA-Vereinbarung festgelegten Supportzeiten.'", "null", "Alert on resource profile when outside SLA hours"));
		}
	}
	/// <summary>
	/// Versions decide the run order. This class has 20220519120117520, which is larger than the
	/// next class's 20220223001715767, so on a fresh database D92231 is applied before D91906 even
	/// though it appears later in the file.
	/// </summary>
	[Tags("CPScript")]
	[Migration(20220519120117520, TransactionBehavior.None)]
	public class mPCID_D91906 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "D", "91906", "DEU", "14", "N'Zeiteinträge können nach dem Einreichen nicht mehr bearbeitet werden.'", "null", "Time sheet > confirmation message"));
		}
	}
	[Tags("CPScript")]
	[Migration(20220223001715767, TransactionBehavior.None)]
	public class mPCID_D92231 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			// The value carries ul and li markup that is stored as written. string.Format leaves
			// it alone because only the template is parsed for {n} placeholders, not these
			// arguments.
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "D", "92231", "DEU", "13", "N'Führen Sie einen der folgenden Schritte aus:<ul><li>Um ein Dashboard anzuzeigen, klicken Sie auf das Anwendungsmenü > [Dashboards] und wählen Sie dann ein Dashboard aus der Liste.</li><li>Wenn Sie dieses Dashboard erstellt haben, müssen Sie Portlets hinzufügen, die darin angezeigt werden sollen.</li><li>Wenn die Dashboard-Liste leer ist, klicken Sie im Benutzermenü auf [Meine Einstellungen] und erstellen Sie im Bereich [Dashboards] ein Dashboard. Zeigen Sie das Dashboard dann hier an.</li></ul>Wenn keine dieser Möglichkeiten zutrifft, wenden Sie sich an Ihren Systemadministrator.'", "null", "Message displayed when a default dashboard is not selected or has no portlets."));
		}
	}
	[Tags("CPScript")]
	[Migration(20210924225645151, TransactionBehavior.None)]
	public class mPCID_D92403 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			// The ÿ-delimited token is stored inside the text unchanged, because this migration
			// does not replace it.
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "D", "92403", "DEU", "13", "N'Achtung: In ÿxÿ Minute(n) enden die in der SLA-Vereinbarung festgelegten Supportzeiten.'", "null", "Alert on resource profile when approaching end of SLA hours"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210830145832943, TransactionBehavior.None)]
	public class mPCID_D94199 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			// Here both text slots get the same Unicode literal instead of null, unlike the
			// entries above, which leave the second slot as NULL.
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "D", "94199", "DEU", "214", "N'Für den Auftrag <strong>steht die Freigabe</strong> zur Archivierung noch aus.'", "N'Für den Auftrag <strong>steht die Freigabe</strong> zur Archivierung noch aus.'", "Contract/Initiative. ÿyÿ = Contract (PSA)/Initiative (ITD)"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210830145832927, TransactionBehavior.None)]
	public class mPCID_D94247 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "D", "94247", "DEU", "214", "N'Der Auftrag ist zur Archivierung <strong>freigegeben</strong> worden.'", "N'Der Auftrag ist zur Archivierung <strong>freigegeben</strong> worden.'", "Contract/Initiative. ÿxÿ = Contract (PSA)/Initiative (ITD)"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210830145832944, TransactionBehavior.None)]
	public class mPCID_D94248 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "D", "94248", "DEU", "214", "N'Die Archivierungsvalidierung für den Auftrag ist <strong>bestanden</strong>.'", "N'Die Archivierungsvalidierung für den Auftrag ist <strong>bestanden</strong>.'", "Contract/Initiative. ÿxÿ = Contract (PSA)/Initiative (ITD)"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210830145832931, TransactionBehavior.None)]
	public class mPCID_D94284 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "D", "94284", "DEU", "214", "N'Der Auftrag ist zur Archivierung <strong>nicht freigegeben</strong> worden.'", "N'Der Auftrag ist zur Archivierung <strong>nicht freigegeben</strong> worden.'", "Contract/Initiative. ÿxÿ = Contract (PSA)/Initiative (ITD)"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210830145832945, TransactionBehavior.None)]
	public class mPCID_D94298 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "D", "94298", "DEU", "214", "N'Die Archivierungsvalidierung für den Auftrag ist <strong>bestanden</strong>.'", "N'Die Archivierungsvalidierung für den Auftrag ist <strong>bestanden</strong>.'", "Contract/Initiative. ÿxÿ = Contract (PSA)/Initiative (ITD)"));
		}
	}
	[Tags("CPScript")]
	[Migration(20220223153924052, TransactionBehavior.None)]
	public class mPCID_D96052 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			// The two text slots differ here (Hauptvertrag versus Hauptauftrag), so this
			// identifier holds two different words.
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "D", "96052", "DEU", "209", "N'Hauptvertrag:'", "N'Hauptauftrag:'", "Contract/Initiative profile. ÿxÿ = Contract (PSA)/Initiative (ITD)"));
		}
	}
	[Tags("CPScript")]
	[Migration(20220223001715779, TransactionBehavior.None)]
	public class mPCID_D98931 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "D", "98931", "DEU", "24", "N'Planung'", "null", "Menu option - [Resource] Scheduling"));
		}
	}
	[Tags("CPScript")]
	[Migration(20221019111622681, TransactionBehavior.None)]
	public class mPCID_D99258 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			// This literal contains no apostrophes, so nothing needs doubling; its parentheses and
			// periods pass through the SQL string as plain text.
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "D", "99258", "DEU", "14", "N'Rechte der US-Regierung<br>Nutzung, Vervielfältigung und Offenlegung durch die US-Regierung unterliegen den Beschränkungen, die im AlbeZo Canada ULC-Lizenzvertrag und in DFARS 227.7202-1(a) und 227.7202-3(a) (1995), DFARS 252.227-7013(c)(1)(ii)(OCT 1988), FAR 12.212(a) (1995), FAR 52.227-19 oder FAR 52.227-14(ALT III), je nachdem welche Bestimmung zutrifft, dargelegt sind.'", "null", "Enterprise Home Page. About dialog"));
		}
	}
	[Tags("CPScript")]
	[Migration(20221019111622670, TransactionBehavior.None)]
	public class mPCID_D99259 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "D", "99259", "DEU", "14", "N'Achtung: Dieses Produkt enthält vertrauliche Informationen und Geschäftsgeheimnisse der AlbeZo Canada ULC. Nutzung, Offenlegung und Vervielfältigung sind ohne vorherige ausdrückliche schriftliche Genehmigung der AlbeZo Canada ULC untersagt.'", "null", "Enterprise Home Page. About dialog"));
		}
	}
	[Tags("CPScript")]
	[Migration(20220922164706636, TransactionBehavior.None)]
	public class mPCID_D99262 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			// This is the last class in the file, but its version is 20220922164706636. That is
			// smaller than the 20221019 versions of D99258 and D99259, so it runs before both of
			// them.
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "D", "99262", "DEU", "10", "N'AlbeZo'", "N'AlbeZo'", "Enterprise Home Page. About dialog. Name of application"));
		}
	}
}
