/*
 * Entry point for one scheduled reminder pass. It takes the run interval in seconds and the data
 * folder from the arguments, or prints usage when fewer than two are given.
 */
using System;

namespace ReminderSender
{
	class Program
	{
		static void Main(string[] args)
		{
			if (args.Length < 2)
			{
				Console.WriteLine();
				Console.WriteLine("You should execute ReminderSender with run interval (same to Windows Scheduler) in seconds and path to WebMail's AppData folder.");
				Console.WriteLine("Example: ReminderSender 120 C:\\Inetpub\\wwwroot\\WMA\\App_Data");
			}
			else
			{
				string cronRun = args[0];
				string appData = args[1];
				ReminderSender reminderSender = new ReminderSender(appData, int.Parse(cronRun));
				reminderSender.Run();
			}
		}
	}
}
