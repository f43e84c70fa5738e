/*
 * Wraps an Action so it can be passed around and later invoked through run.
 */
using System;

namespace MPos.ConnectionLayer
{
	public class Runnable
	{
		private Action action;

		public Runnable(Action action)
		{
			this.action = action;
		}

		public void run()
		{
			action();
		}
	}
}
