/*
 * Rebuilds the ContactExternals table so its name, contact and organisation text columns compare
 * case-insensitively under SQLite's NOCASE collation. SQLite's ALTER TABLE cannot change a
 * column's collation, so Up creates a new table, copies the rows across, drops the old table and
 * renames the new one. The steps must run in that order.
 */
using Microsoft.EntityFrameworkCore.Migrations;

namespace TalsaRen.Migrations
{
    public partial class textcollatechange : Migration
    {
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // Key, dates, Discriminator and EWSId keep the default binary collation; the other
            // text columns get NOCASE, so 'smith' and 'Smith' compare and sort as equal.
            migrationBuilder.Sql("CREATE TABLE \"ContactExternals_New\" (\r\n\r\n    'ContactExternalID' INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT,\r\n    'CreatedDate'   TEXT NOT NULL,\r\n    'Discriminator' TEXT NOT NULL,\r\n    'ModifiedDate'  TEXT NOT NULL,\r\n    'EWSId' TEXT,\r\n    'AssistantName' TEXT COLLATE NOCASE,\r\n    'DisplayName'   TEXT COLLATE NOCASE,\r\n    'FirstName' TEXT COLLATE NOCASE,\r\n    'LastName'  TEXT COLLATE NOCASE,\r\n    'Office'    TEXT COLLATE NOCASE,\r\n    'Location'  TEXT COLLATE NOCASE,\r\n    'SipAddress'    TEXT COLLATE NOCASE,\r\n    'EmailAddress'  TEXT COLLATE NOCASE,\r\n    'WorkPhone' TEXT COLLATE NOCASE,\r\n    'MobilePhone'   TEXT COLLATE NOCASE,\r\n    'JobTitle'  TEXT COLLATE NOCASE,\r\n    'Department'    TEXT COLLATE NOCASE,\r\n    'Company'   TEXT COLLATE NOCASE)");
            // Copies every row with its key unchanged. Explicit column lists pair columns by name,
            // and SQLite names are case-insensitive, so ContactExternalID matches
            // ContactExternalId.
            migrationBuilder.Sql("insert into ContactExternals_New (\r\n                                   ContactExternalID,\r\n                                   CreatedDate,\r\n                                   Discriminator,\r\n                                   ModifiedDate,\r\n                                   EWSId,\r\n                                   AssistantName,\r\n                                   DisplayName,\r\n                                   FirstName,\r\n                                   LastName,\r\n                                   Office,\r\n                                   Location,\r\n                                   SipAddress,\r\n                                   EmailAddress,\r\n                                   WorkPhone,\r\n                                   MobilePhone,\r\n                                   JobTitle,\r\n                                   Department,\r\n                                   Company) \r\n                                select ContactExternalID,\r\n                                   CreatedDate,\r\n                                   Discriminator,\r\n                                   ModifiedDate,\r\n                                   EWSId,\r\n                                   AssistantName,\r\n                                   DisplayName,\r\n                                   FirstName,\r\n                                   LastName,\r\n                                   Office,\r\n                                   Location,\r\n                                   SipAddress,\r\n                                   EmailAddress,\r\n                                   WorkPhone,\r\n                                   MobilePhone,\r\n                                   JobTitle,\r\n                                   Department,\r\n                                   Company from ContactExternals");
            // Dropping frees the name for the rename and also removes the old table's indexes.
            migrationBuilder.Sql("drop table ContactExternals");
            migrationBuilder.Sql("alter table ContactExternals_New rename to ContactExternals");
            // Restores the unique EWSId index lost with the drop; it allows many NULLs but fails
            // if two copied rows share a non-null EWSId.
            migrationBuilder.CreateIndex(name: "IX_ContactExternals_EWSId", table: "ContactExternals", column: "EWSId", unique: true);
        }

        /// <summary>
        /// Empty, so reverting leaves the rebuilt table and its NOCASE columns in place.
        /// </summary>
        protected override void Down(MigrationBuilder migrationBuilder)
        {
        }
    }
}
