/*
 * Fans out dialog-success notifications to every registered observer. It is itself an observer, so
 * callers can notify many through a single reference.
 */
using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Packet;
using System.Collections.Generic;

namespace SOLTEDOR.Communication
{
	public class CommunicationObserverList : ICommunicationObserver
	{
		private ICollection<ICommunicationObserver> Observers;

		public CommunicationObserverList()
		{
			Observers = new List<ICommunicationObserver>();
		}

		/// <summary>
		/// Duplicates are allowed, and an observer added twice is notified twice. Remove drops only
		/// the first match.
		/// </summary>
		internal void Add(ICommunicationObserver observer)
		{
			Observers.Add(observer);
		}

		internal void Remove(ICommunicationObserver observer)
		{
			Observers.Remove(observer);
		}

		public void OnDialogSendSuccessful(SoltedorDialog request, SoltedorDialog response, SoltedorPacket requestPacket, SoltedorResponse responsePacket)
		{
			// Observers are called in the order they were added. Adding or removing one from
			// inside a callback changes the list mid-enumeration, and the foreach then throws.
			foreach(ICommunicationObserver observer in Observers)
			{
				observer.OnDialogSendSuccessful (request, response, requestPacket, responsePacket);
			}
		}
	}
}
