/*
 * Supplies Spanish (ESP) texts through FluentMigrator, each class running one SQL statement built
 * from MigrationHelper.PageContentTemplate. The template is filled with the letter S, an
 * identifier, the language code, a further number, one or two Unicode SQL literals and an English
 * note naming the table and column. Most entries are time-zone texts, where the Name, Description
 * and ExchDescription of one Code each get their own class and identifier; for example, BCHT uses
 * S203260, S203261 and S203262. The runner orders them by the Migration version, and every Down
 * throws.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
	#region S
	/// <summary>
	/// The region only groups the classes in the editor; it has no effect on which migrations are
	/// found or on the order they run in.
	/// </summary>
	[Tags("CPScript")]
	[Migration(20210830145832765, TransactionBehavior.None)]
	public class mPCID_S201533 : Migration
	{
		/// <summary>
		/// Rolling back across this version throws NotSupportedException, because no SQL exists to
		/// restore the earlier text.
		/// </summary>
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			// Unlike most entries here, the second text slot gets its own literal (Ubicación)
			// rather than null, so one identifier carries two different Spanish words.
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "201533", "ESP", "9", "N'Región de ventas'", "N'Ubicación'", "Table=TitleDefinitionDescription"));
		}
	}
	[Tags("CPScript")]
	[Migration(20220223001715768, TransactionBehavior.None)]
	public class mPCID_S203084 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			// The \n sequences are C# escapes, so the SQL literal receives real line breaks. The
			// ÿ-delimited tokens are stored exactly as written, because this migration does not
			// fill them in. The two literals differ in wording (contratos versus iniciativas).
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203084", "ESP", "100", "N'Los siguientes contratos han sido actualizados:\n 1. Categoría laboral: ÿBillingRoleNameÿ\n 2. Nuevas tarifas:\n    Tarifa de cobro diaria: ÿDailyBillingRateÿ\n    Tarifa de cobro horaria: ÿHourlyBillingRateÿ\n    Tarifa de costo diaria: ÿDailyCostRateÿ\n    Tarifa de costo horaria: ÿHourlyCostRateÿ\n 3. Divisa: ÿCurrencyÿ\n 4. Fecha de vigencia: ÿEffectiveDateÿ\n 5. Lista de empresas y contratos:\n ÿCompanyEngagementListÿ'", "N'Las siguientes iniciativas han sido actualizadas:\n 1. Categoría Laboral: ÿBillingRoleNameÿ\n 2. Nuevas tarifas:\n    Tarifa de cobro diaria: ÿDailyBillingRateÿ\n    Tarifa de cobro horaria: ÿHourlyBillingRateÿ\n    Tarifa de costo diaria: ÿDailyCostRateÿ\n    Tarifa de costo horaria: ÿHourlyCostRateÿ\n 3. Divisa: ÿCurrencyÿ\n 4. Fecha de vigencia: ÿEffectiveDateÿ\n 5. Lista de clientes e iniciativas:\n ÿCompanyEngagementListÿ'", "Table=Email. Notification: Contract Billing and Cost Rates Updated. Body text"));
		}
	}
	[Tags("CPScript")]
	[Migration(20220223001715747, TransactionBehavior.None)]
	public class mPCID_S203086 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			// Versions order this pair of bodies: 20220223001715747 is smaller than S203084's
			// 20220223001715768, so on a fresh database this body is written first.
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203086", "ESP", "100", "N'Las siguientes ventas potenciales han sido actualizadas:\n 1. Categoría laboral: ÿBillingRoleNameÿ\n 2. Nuevas tarifas:\n    Tarifa de cobro diaria: ÿDailyBillingRateÿ\n    Tarifa de cobro horaria: ÿHourlyBillingRateÿ\n    Tarifa de costo diaria: ÿDailyCostRateÿ\n    Tarifa de costo horaria: ÿHourlyCostRateÿ\n 3. Divisa: ÿCurrencyÿ\n 4. Fecha de vigencia: ÿEffectiveDateÿ\n 5. Lista de clientes y ventas potenciales:\nÿCompanyOpportunityListÿ'", "N'Las siguientes propuestas han sido actualizadas:\n 1. Categoría Laboral: ÿBillingRoleNameÿ\n 2. Nuevas tarifas:\n    Tarifa de cobro diaria: ÿDailyBillingRateÿ\n    Tarifa de cobro horaria: ÿHourlyBillingRateÿ\n    Tarifa de costo diaria: ÿDailyCostRateÿ\n    Tarifa de costo horaria: ÿHourlyCostRateÿ\n 3. Divisa: ÿCurrencyÿ\n 4. Fecha de vigencia: ÿEffectiveDateÿ\n 5. Lista de clientes y propuestas:\nÿCompanyOpportunityListÿ'", "Table=Email. Notification: Opportunity Service Rates Updated. Body"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210920130034912, TransactionBehavior.None)]
	public class mPCID_S203218 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			// Time-zone Name entries pass null for the second slot, so only the first text is set.
			// The note records the Code and the column, which is how the Name, Description and
			// ExchDescription entries for one zone can be matched up when reading this file.
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203218", "ESP", "100", "N'CET (GMT+01:00)'", "null", "Table=TimeZone, ColumnName=Name, Code=ABT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210920130034925, TransactionBehavior.None)]
	public class mPCID_S203224 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203224", "ESP", "100", "N'GST (GMT+04:00)'", "null", "Table=TimeZone, ColumnName=Name, Code=ADT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210920130034913, TransactionBehavior.None)]
	public class mPCID_S203230 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203230", "ESP", "100", "N'EET (GMT+02:00)'", "null", "Table=TimeZone, ColumnName=Name, Code=AIT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210924225645509, TransactionBehavior.None)]
	public class mPCID_S203231 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			// Description entries carry 20210924 versions, which are later than every 20210920
			// Name version here. As a result, all Name texts in this file are applied before any
			// Description text, whatever their position.
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203231", "ESP", "100", "N'Atenas, Bucarest'", "null", "Table=TimeZone, ColumnName=Description, Code=AIT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210924225645497, TransactionBehavior.None)]
	public class mPCID_S203232 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			// This ExchDescription entry is dated with the 20210924 batch, while the BCHT and BLT
			// ExchDescription entries use 20211026 versions, so this one runs before them.
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203232", "ESP", "100", "N'(GMT+02:00) Atenas, Bucarest'", "null", "Table=TimeZone, ColumnName=ExchDescription, Code=AIT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210920130034926, TransactionBehavior.None)]
	public class mPCID_S203233 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203233", "ESP", "100", "N'AST (GMT+03:00)'", "null", "Table=TimeZone, ColumnName=Name, Code=AKT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210920130034914, TransactionBehavior.None)]
	public class mPCID_S203236 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			// The negative offset is only characters inside the literal; the database receives a
			// string, not a time value.
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203236", "ESP", "100", "N'AKST (GMT-09:00)'", "null", "Table=TimeZone, ColumnName=Name, Code=ALT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210920130034927, TransactionBehavior.None)]
	public class mPCID_S203239 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203239", "ESP", "100", "N'NOVT (GMT+07:00)'", "null", "Table=TimeZone, ColumnName=Name, Code=ANT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210920130034915, TransactionBehavior.None)]
	public class mPCID_S203242 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203242", "ESP", "100", "N'MST (GMT-07:00)'", "null", "Table=TimeZone, ColumnName=Name, Code=ART"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210920130034934, TransactionBehavior.None)]
	public class mPCID_S203245 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203245", "ESP", "100", "N'ALMT (GMT+06:00)'", "null", "Table=TimeZone, ColumnName=Name, Code=ASDT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210920130034916, TransactionBehavior.None)]
	public class mPCID_S203254 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203254", "ESP", "100", "N'AZOT (GMT-01:00)'", "null", "Table=TimeZone, ColumnName=Name, Code=AZT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210920130034935, TransactionBehavior.None)]
	public class mPCID_S203257 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			// The same Name text appears under more than one Code (AST for both AKT and BAT). Each
			// is a separate identifier and migration, so editing one leaves the other unchanged.
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203257", "ESP", "100", "N'AST (GMT+03:00)'", "null", "Table=TimeZone, ColumnName=Name, Code=BAT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210920130034917, TransactionBehavior.None)]
	public class mPCID_S203260 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203260", "ESP", "100", "N'CST (GMT+08:00)'", "null", "Table=TimeZone, ColumnName=Name, Code=BCHT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210924225645510, TransactionBehavior.None)]
	public class mPCID_S203261 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203261", "ESP", "100", "N'Pekín, Chongqing, Urumqi'", "null", "Table=TimeZone, ColumnName=Description, Code=BCHT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20211026215254757, TransactionBehavior.None)]
	public class mPCID_S203262 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			// Version 20211026215254757 comes after every 20210924 Description entry, so a
			// database upgraded only as far as that batch does not have this text yet.
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203262", "ESP", "100", "N'(GMT+08:00) Beijing, Chongqing, Urumqi'", "null", "Table=TimeZone, ColumnName=ExchDescription, Code=BCHT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210920130034936, TransactionBehavior.None)]
	public class mPCID_S203263 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203263", "ESP", "100", "N'CET (GMT+01:00)'", "null", "Table=TimeZone, ColumnName=Name, Code=BCT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210920130034918, TransactionBehavior.None)]
	public class mPCID_S203266 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203266", "ESP", "100", "N'GFT (GMT-03:00)'", "null", "Table=TimeZone, ColumnName=Name, Code=BGT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210924225645501, TransactionBehavior.None)]
	public class mPCID_S203267 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203267", "ESP", "100", "N'Buenos Aires'", "null", "Table=TimeZone, ColumnName=Description, Code=ARGT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210920130034940, TransactionBehavior.None)]
	public class mPCID_S203272 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203272", "ESP", "100", "N'ICT (GMT+07:00)'", "null", "Table=TimeZone, ColumnName=Name, Code=BJT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210920130034922, TransactionBehavior.None)]
	public class mPCID_S203275 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203275", "ESP", "100", "N'COT (GMT-05:00)'", "null", "Table=TimeZone, ColumnName=Name, Code=BLT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210924225645511, TransactionBehavior.None)]
	public class mPCID_S203276 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			// The N prefix keeps the accented á intact; a plain, non-Unicode literal could lose
			// it.
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203276", "ESP", "100", "N'Bogotá'", "null", "Table=TimeZone, ColumnName=Description, Code=BLT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20211026215254767, TransactionBehavior.None)]
	public class mPCID_S203277 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203277", "ESP", "100", "N'(GMT-05:00) Bogotá'", "null", "Table=TimeZone, ColumnName=ExchDescription, Code=BLT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210920130034941, TransactionBehavior.None)]
	public class mPCID_S203278 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203278", "ESP", "100", "N'CET (GMT+01:00)'", "null", "Table=TimeZone, ColumnName=Name, Code=BPT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210920130034923, TransactionBehavior.None)]
	public class mPCID_S203284 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203284", "ESP", "100", "N'AZT (GMT+04:00)'", "null", "Table=TimeZone, ColumnName=Name, Code=BTT"));
		}
	}
	[Tags("CPScript")]
	[Migration(20210920130034942, TransactionBehavior.None)]
	public class mPCID_S203287 : Migration
	{
		public override void Down()
		{
			throw new System.NotSupportedException();
		}

		public override void Up()
		{
			// Versions need not rise with the identifier: S203284 has ...923, S203278 has ...941
			// and S203287 has ...942. The runner therefore applies them as 203284, then 203278,
			// then 203287, sorting only by version.
			Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "S", "203287", "ESP", "100", "N'EET (GMT+02:00)'", "null", "Table=TimeZone, ColumnName=Name, Code=CAIT"));
		}
	}

	#endregion S
}
