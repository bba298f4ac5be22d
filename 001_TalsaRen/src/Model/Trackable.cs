/*
 * Base entity whose static constructor registers EF Core trigger handlers. These stamp CreatedDate
 * and ModifiedDate with the same UTC time on insert, and refresh ModifiedDate on update.
 */
using EntityFrameworkCore.Triggers;
using System;
using Microsoft.EntityFrameworkCore;

namespace TalsaRen.Model
{
	public abstract class Trackable
	{
		public DateTime CreatedDate { get; set; }
		public DateTime ModifiedDate { get; set; }

		static Trackable()
		{
			Triggers<Trackable>.Inserting += entry =>
				entry.Entity.CreatedDate = entry.Entity.ModifiedDate = DateTime.UtcNow;
			Triggers<Trackable>.Updating += entry =>
				entry.Entity.ModifiedDate = DateTime.UtcNow;
		}
	}
}
