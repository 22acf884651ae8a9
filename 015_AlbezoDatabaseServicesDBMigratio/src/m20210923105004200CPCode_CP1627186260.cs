/*
 * Runs the embedded script GetDirectory.sql when migrating up to this version; Down throws
 * NotImplementedException, so this version cannot be rolled back.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Migration(20210923105004200, TransactionBehavior.Default), Tags("CPCode")]
    public class m20210923105004200CPCode_CP1627186260 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("GetDirectory.sql");
        }
    }
}
