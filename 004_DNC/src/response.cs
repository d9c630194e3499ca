/*
 * One selectable input, pairing a numeric Id with action and description text.
 */
using System;

namespace DNC
{
	public class Response
	{
		public int Id { get; set; }
		public string Action { get; set; } = "";
		public string Description { get; set; } = "";
		public Response(int id, string action, string desc)
		{
			Id = id;
			Action = action;
			Description = desc;
		}
	}

}
