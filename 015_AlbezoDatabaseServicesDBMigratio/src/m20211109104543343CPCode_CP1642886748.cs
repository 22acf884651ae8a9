/*
 * Runs two embedded scripts, GetTeamFoldersForProfile.sql and then
 * FT_GetAccessibleTeamFoldersbyEntityType.sql, in that order when migrating up; Down throws, so
 * there is no rollback.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Migration(20211109104543343, TransactionBehavior.Default), Tags("CPCode")]
    public class m20211109104543343CPCode_CP1642886748 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.EmbeddedScript("GetTeamFoldersForProfile.sql");
            Execute.EmbeddedScript("FT_GetAccessibleTeamFoldersbyEntityType.sql");
        }
    }
}
