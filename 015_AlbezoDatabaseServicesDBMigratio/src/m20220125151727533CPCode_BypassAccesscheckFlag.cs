/*
 * Runs four embedded SQL scripts, daCustomerEdit_GetPK, daEngagementEdit_GetPK,
 * daOpportunity_GetPK and daRequestEdit_GetPK, one after another when migrating up; Down throws,
 * so this version cannot be rolled back.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Migration(20220125151727533, TransactionBehavior.Default), Tags("CPCode")]
    public class m20220125151727533CPCode_BypassAccesscheckFlag : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("daCustomerEdit_GetPK.sql");
            Execute.EmbeddedScript("daEngagementEdit_GetPK.sql");
            Execute.EmbeddedScript("daOpportunity_GetPK.sql");
            Execute.EmbeddedScript("daRequestEdit_GetPK.sql");
        }
    }
}
