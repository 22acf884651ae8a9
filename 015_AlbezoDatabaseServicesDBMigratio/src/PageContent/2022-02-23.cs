/*
 * Inserts Italian page-content text into the database through FluentMigrator, with one migration
 * class for each text entry. Each class is tagged "CPScript" and has its own version number. The
 * runner applies the classes in ascending version order, not in the order they appear here, and
 * records each applied version so it does not run again. Each Up fills the statically imported
 * PageContentTemplate with seven positional values through string.Format and passes the resulting
 * SQL to Execute.Sql. The classes share no state, and every Down throws, so none of these versions
 * can be rolled back.
 */
using FluentMigrator;
using System;
using static Albezo.DatabaseServices.DBMigrations.MigrationHelper;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
	/// <summary>
	/// Runner tag filters decide whether this class is picked up, so a run filtered on tags that
	/// leave out "CPScript" skips it. The Migration version must be unique across the assembly,
	/// because FluentMigrator rejects the migration set when two classes share a version. Any new
	/// entry therefore needs an unused number.
	/// </summary>
	[Tags("CPScript")]
	[Migration(20220223001715955L)]
	public class mPCID_I48025 : Migration
	{
		/// <summary>
		/// A rollback that goes past this version reaches this throw and stops with
		/// NotImplementedException instead of undoing what Up did, so a down run cannot cross this
		/// version.
		/// </summary>
		public override void Down()
		{
			throw new NotImplementedException();
		}

		/// <summary>
		/// The runner calls Up only when this version is not yet recorded in its version table, so
		/// editing the arguments later has no effect on databases that already applied it.
		/// </summary>
		public override void Up()
		{
			// string.Format maps these seven values to placeholders {0} through {6} by position:
			// "I", the numeric id as text, "ITA", a bare number, the main text, a second value and
			// a free-text note. The fifth and sixth values are already written as SQL N'...'
			// literals or the bare word null, so they are pasted into the SQL unchanged. A
			// placeholder above {6} in the template would make string.Format throw
			// FormatException.
			string sqlStatement = string.Format(PageContentTemplate, "I", "48025", "ITA", "5", "N'Tipo di account'", "null", "Customer list view - column heading");
			// Execute.Sql records the formatted text as a raw SQL expression. Nothing reaches the
			// database until the runner processes this migration, and an SQL error at that point
			// fails the run at this version.
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715941L)]
	public class mPCID_I48026 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// Other entries fill this same sixth slot with a full N'...' literal, so the template
			// cannot add quotes around it. The word null therefore reaches the SQL as the keyword,
			// not as the text 'null'.
			string sqlStatement = string.Format(PageContentTemplate, "I", "48026", "ITA", "5", "N'Account manager'", "null", "Customer list view - column heading");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715782L)]
	public class mPCID_I48027 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// This is one of the few entries whose sixth value is a second N'...' literal instead
			// of null, so both Italian texts end up in the generated SQL.
			string sqlStatement = string.Format(PageContentTemplate, "I", "48027", "ITA", "5", "N'Funzionario commerciale'", "N'Responsabile di cliente'", "Customer list view - column heading");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715956L)]
	public class mPCID_I48028 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48028", "ITA", "5", "N'Aggiornato'", "null", "Customer list view - column heading");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715942L)]
	public class mPCID_I48029 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// The fourth value changes from 5 to 20 here. It is passed as unquoted text, so a typo
			// in it is caught only when the database runs the statement, not at compile time.
			string sqlStatement = string.Format(PageContentTemplate, "I", "48029", "ITA", "20", "N'Cliente potenziale'", "null", "Contract list view - legend item");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715963L)]
	public class mPCID_I48030 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48030", "ITA", "20", "N'Probabile'", "null", "Contract list view - legend item");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715943L)]
	public class mPCID_I48031 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// Only the id, the text and the note differ from the neighbouring legend entries. The
			// fourth value stays 20 for this whole contract legend group.
			string sqlStatement = string.Format(PageContentTemplate, "I", "48031", "ITA", "20", "N'Firmato'", "null", "Contract list view - legend item");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715964L)]
	public class mPCID_I48032 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48032", "ITA", "20", "N'Lavori in corso'", "null", "Contract list view - legend item");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715944L)]
	public class mPCID_I48033 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48033", "ITA", "20", "N'Inattivo'", "null", "Contract list view - legend item");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715965L)]
	public class mPCID_I48034 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48034", "ITA", "20", "N'Completato'", "null", "Contract list view - legend item");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715945L)]
	public class mPCID_I48035 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48035", "ITA", "20", "N'Chiuso'", "null", "Contract list view - legend item");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715966L)]
	public class mPCID_I48036 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// For the contract column headers the fourth value returns to 5, the same value used
			// by the customer column headings above.
			string sqlStatement = string.Format(PageContentTemplate, "I", "48036", "ITA", "5", "N'Tutti i contratti'", "null", "Contract list view - column header");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715946L)]
	public class mPCID_I48037 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48037", "ITA", "5", "N'Stato'", "null", "Contract list view - column header");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715967L)]
	public class mPCID_I48038 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48038", "ITA", "5", "N'Categoria di contratti'", "null", "Contract list view - column header");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715947L)]
	public class mPCID_I48039 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48039", "ITA", "5", "N'Contatto principale'", "null", "Contract list view - column header");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715968L)]
	public class mPCID_I48040 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48040", "ITA", "5", "N'Responsabile di contratto'", "null", "Contract list view - column header");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715948L)]
	public class mPCID_I48041 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48041", "ITA", "5", "N'Importo'", "null", "Contract list view - column header");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715969L)]
	public class mPCID_I48042 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48042", "ITA", "5", "N'Aggiornato'", "null", "Contract list view - column header");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715949L)]
	public class mPCID_I48043 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// The N prefix marks a Unicode SQL literal, which keeps accented letters such as à
			// intact. The % sign needs no escaping, because string.Format treats only braces
			// specially and % has no meaning inside a plain SQL string literal.
			string sqlStatement = string.Format(PageContentTemplate, "I", "48043", "ITA", "20", "N'Probabilità di 100%'", "null", "Opportunity list view - legend item");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715970L)]
	public class mPCID_I48044 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48044", "ITA", "20", "N'Probabilità di 90%'", "null", "Opportunity list view - legend item");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715950L)]
	public class mPCID_I48045 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48045", "ITA", "20", "N'Probabilità di 65%'", "null", "Opportunity list view - legend item");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715971L)]
	public class mPCID_I48046 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48046", "ITA", "20", "N'Probabilità di 50%'", "null", "Opportunity list view - legend item");
			Execute.Sql(sqlStatement);
		}
	}

	/// <summary>
	/// Version …957 places this entry ahead of mPCID_I48044 (…970) and mPCID_I48046 (…971) in run
	/// order, although it appears after them here.
	/// </summary>
	[Tags("CPScript")]
	[Migration(20220223001715957L)]
	public class mPCID_I48047 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48047", "ITA", "20", "N'Probabilità di 25%'", "null", "Opportunity list view - legend item");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715972L)]
	public class mPCID_I48048 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48048", "ITA", "20", "N'Probabilità di 0%'", "null", "Opportunity list view - legend item");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715958L)]
	public class mPCID_I48049 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// The text matches mPCID_I48037 and mPCID_I48058. These entries differ in id, note and
			// fourth value (20 here, 5 in the other two), and each is applied as a separate
			// migration.
			string sqlStatement = string.Format(PageContentTemplate, "I", "48049", "ITA", "20", "N'Stato'", "null", "Opportunity list view - column header");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715973L)]
	public class mPCID_I48050 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48050", "ITA", "5", "N'Ricavi previsti'", "null", "Opportunity list view - column header");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715959L)]
	public class mPCID_I48051 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48051", "ITA", "5", "N'Probabilità'", "null", "Opportunity list view - column header");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715974L)]
	public class mPCID_I48052 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48052", "ITA", "20", "N'Progetto attivo'", "null", "Project list view - legend item");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715960L)]
	public class mPCID_I48053 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48053", "ITA", "20", "N'Progetto inattivo'", "null", "Project list view - legend item");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715984L)]
	public class mPCID_I48054 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48054", "ITA", "20", "N'Progetto completato'", "null", "Project list view - legend item");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715961L)]
	public class mPCID_I48055 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48055", "ITA", "20", "N'Progetto bozza'", "null", "Project list view - legend item");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715985L)]
	public class mPCID_I48056 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// The project filter options use 7 as the fourth value, passed like the others as bare
			// text.
			string sqlStatement = string.Format(PageContentTemplate, "I", "48056", "ITA", "7", "N'Tutti i progetti'", "null", "Project list view - filter option");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715962L)]
	public class mPCID_I48057 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48057", "ITA", "7", "N'Progetti personali'", "null", "Project list view - filter option");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715986L)]
	public class mPCID_I48058 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48058", "ITA", "5", "N'Stato'", "null", "Project list view - column header");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715975L)]
	public class mPCID_I48059 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48059", "ITA", "5", "N'Fatturabile'", "null", "Project list view - column header");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715987L)]
	public class mPCID_I48060 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48060", "ITA", "5", "N'Contatto di progetto'", "null", "Project list view - column header");
			Execute.Sql(sqlStatement);
		}
	}

	/// <summary>
	/// Version 20220223153923912 is larger than every 20220223001715… version in the file, so this
	/// entry runs after all of those regardless of where it sits here.
	/// </summary>
	[Tags("CPScript")]
	[Migration(20220223153923912L)]
	public class mPCID_I48061 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// The main text carries HTML markup inside the SQL literal. string.Format leaves the
			// angle brackets alone, so the tags are stored as written.
			string sqlStatement = string.Format(PageContentTemplate, "I", "48061", "ITA", "13", "N'<strong>Non si ha più accesso</strong> alla vista'", "null", "List views - message");
			Execute.Sql(sqlStatement);
		}
	}

	/// <summary>
	/// 20220324132339350 is the second-highest version in the file, so only mPCID_I60254 runs after
	/// this entry.
	/// </summary>
	[Tags("CPScript")]
	[Migration(20220324132339350L)]
	public class mPCID_I48062 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48062", "ITA", "9", "N'Elementi per pagina'", "null", "List views - number of items per page");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715977L)]
	public class mPCID_I48063 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// string.Format substitutes only brace placeholders, so the ÿxÿ and ÿyÿ markers are
			// plain characters to it and reach the database as written. The note says they stand
			// for page numbers.
			string sqlStatement = string.Format(PageContentTemplate, "I", "48063", "ITA", "9", "N'Pagina ÿxÿ di ÿyÿ'", "null", "List views - pagination - ÿxÿ and ÿyÿ = number of pages");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715785L)]
	public class mPCID_I48064 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// In a regular C# string, \\n is a backslash followed by n. The SQL literal therefore
			// holds those two characters rather than a line break, and SQL string literals do not
			// convert them into one. This entry also passes a second literal and an empty note.
			string sqlStatement = string.Format(PageContentTemplate, "I", "48064", "ITA", "14", "N'La campagna è stata modificata.\\nSe si chiude questa pagina, le modifiche andranno perse.'", "N'La fonte è stata modificata.\\nSe si chiude questa pagina, le modifiche andranno perse.'", "");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715989L)]
	public class mPCID_I48065 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// The fourth value 13 is shared with the other list-view messages, mPCID_I48061 and
			// mPCID_I48067.
			string sqlStatement = string.Format(PageContentTemplate, "I", "48065", "ITA", "13", "N'Il numero di elementi supera il limite consentito.'", "null", "List views - message when number exceeds maximum in web.config");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715978L)]
	public class mPCID_I48066 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "48066", "ITA", "24", "N'Struttura'", "null", "Menu command to display tree view");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715990L)]
	public class mPCID_I48067 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// The apostrophe in un'attività is doubled because a single quote ends an SQL string
			// literal. With only one quote, the literal would close early and the statement would
			// fail to parse.
			string sqlStatement = string.Format(PageContentTemplate, "I", "48067", "ITA", "13", "N'Selezionare un progetto o un''attività nella struttura'", "null", "Info in Details view after switching to tree view");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715788L)]
	public class mPCID_I48068 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// A second N'...' literal fills the sixth slot here as well. Like mPCID_I48027 and
			// mPCID_I48064, its version (…788) is among the lowest in the file, so it runs early.
			string sqlStatement = string.Format(PageContentTemplate, "I", "48068", "ITA", "7", "N'Tutte le opportunità'", "N'Tutte le commesse potenziali'", "Opportunity list view - filter option");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223001715979L)]
	public class mPCID_I48069 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// The fourth value 3 appears only on this entry in the file.
			string sqlStatement = string.Format(PageContentTemplate, "I", "48069", "ITA", "3", "N'Applica'", "null", "Button to apply column filters in list views");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223153923915L)]
	public class mPCID_I50210 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// From here through mPCID_I56439 the fourth value is 100, and the notes are longer
			// free text.
			string sqlStatement = string.Format(PageContentTemplate, "I", "50210", "ITA", "100", "N'Costo del tempo di progetti di riferimento totale (non associato a forfait)'", "null", "Cognos. Financial Analysis");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223153923918L)]
	public class mPCID_I56435 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// Unlike the text values, this seventh value is passed without N'...' around it, so it
			// goes into the template exactly as typed.
			string sqlStatement = string.Format(PageContentTemplate, "I", "56435", "ITA", "100", "N'Forfait (scheda)'", "null", "CPMetadata table, pagecontentId, the field is used to allow user to configur hiding the FixedFee tab/section of Budget dialogue");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223153923935L)]
	public class mPCID_I56436 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "56436", "ITA", "100", "N'Prodotti (scheda)'", "null", "CPMetadata table, pagecontentId, the field is used to allow user to configur hiding the Product tab/section of Budget dialogue");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223153923938L)]
	public class mPCID_I56437 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			string sqlStatement = string.Format(PageContentTemplate, "I", "56437", "ITA", "100", "N'Spese (scheda)'", "null", "CPMetadata table, pagecontentId, the field is used to allow user to configur hiding the Expense tab/section of Budget dialogue");
			Execute.Sql(sqlStatement);
		}
	}

	[Tags("CPScript")]
	[Migration(20220223153923941L)]
	public class mPCID_I56439 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// This statement has the same shape as the three entries before it, with only the id,
			// text, note and version changed. Each one is applied and recorded on its own.
			string sqlStatement = string.Format(PageContentTemplate, "I", "56439", "ITA", "100", "N'Accesso (scheda)'", "null", "CPMetadata table, pagecontentId, the field is used to allow user to configur hiding the Access tab/section of Budget dialogue");
			Execute.Sql(sqlStatement);
		}
	}

	/// <summary>
	/// 20220824112549841 is the highest version in the file, so on a fresh database this is the
	/// last of these entries to run.
	/// </summary>
	[Tags("CPScript")]
	[Migration(20220824112549841L)]
	public class mPCID_I60254 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// The fourth value returns to 5 for this worksheet field, the same value the earlier
			// column headers use.
			string sqlStatement = string.Format(PageContentTemplate, "I", "60254", "ITA", "5", "N'Restrizioni immissione tempo di attività aperta'", "null", "Project Worksheet, task view field");
			Execute.Sql(sqlStatement);
		}
	}

	/// <summary>
	/// Version …991 is the highest in the 20220223001715 group. Although listed last, this entry
	/// runs after the rest of that group but before mPCID_I48061 and the other 20220223153923
	/// versions.
	/// </summary>
	[Tags("CPScript")]
	[Migration(20220223001715991L)]
	public class mPCID_I60833 : Migration
	{
		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			// The fourth value 18 appears only here. As with every Up in this file, the runner's
			// version record keeps this statement from running twice on the same database.
			string sqlStatement = string.Format(PageContentTemplate, "I", "60833", "ITA", "18", "N'Impostazioni personali'", "null", "Mobility. Home page");
			Execute.Sql(sqlStatement);
		}
	}
}
