/*
 * Adds a nullable PersonaFilled column to the ContactExternals table on upgrade and drops it again
 * on rollback.
 */
using Microsoft.EntityFrameworkCore.Migrations;

namespace TalsaRen.Migrations
{
    public partial class addpersonafilled : Migration
    {
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // Nullable, so rows already in the table read NULL and need no default value.
            migrationBuilder.AddColumn<bool>(
                name: "PersonaFilled",
                table: "ContactExternals",
                nullable: true);
        }

        protected override void Down(MigrationBuilder migrationBuilder)
        {
            migrationBuilder.DropColumn(
                name: "PersonaFilled",
                table: "ContactExternals");
        }
    }
}
