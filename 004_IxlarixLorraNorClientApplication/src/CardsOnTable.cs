/*
 * Keeps an ordered list of table columns, each one a CardSet that starts empty and is addressed by
 * a zero-based index. A column must be added with AddColumn before AddCard can place cards in it,
 * and removing a column shifts later indexes down by one.
 */
using System;
using Ixlarix.GameManagement.Types;

namespace Ixlarix.LorraNor.ClientApplication
{
	internal class CardsOnTable
	{
		private System.Collections.ArrayList columns;
		
		public int Columns
		{
			get
			{
				return columns.Count;
			}
		}
		
		public CardSet this[int index]
		{
			get
			{
				// An index outside the columns, such as 3 when there are three columns, throws
				// ArgumentOutOfRangeException here.
				if (index >= 0  &&  index < Columns)
				{
					return (CardSet) this.columns[index] ;
				}
				throw new ArgumentOutOfRangeException();
			}
			
		}
		
		public CardsOnTable()
		{
			columns = new System.Collections.ArrayList();
		}
		
		/// <summary>
		/// aggiunge una colonna vuota
		/// </summary>
		public void AddColumn()
		{
			CardSet cards = new CardSet();
			columns.Add(cards);
		}
		
		public void RemoveColumn(int position)
		{
			columns.RemoveAt(position);
		}
		
		public void Clear()
		{
			columns.Clear();
		}
		
		/// <summary>
		/// aggiunge una carta in coda
		/// </summary>
		public void AddCard(Card c, int column)
		{
			CardSet cards = (CardSet)columns[column];
			cards.AddCard(c);
		}

		public void AddCard(Card c, int column, int position)
		{
			CardSet cards = (CardSet)columns[column];
			cards.AddCard(c, position);
		}
	}
}
