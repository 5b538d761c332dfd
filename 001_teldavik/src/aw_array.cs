/*
 * Stores items in an append-only list built from a linked chain of fixed-size arrays, so growing
 * never copies earlier items. push fills the last chunk and links a new one when it is full. The
 * enumerator walks every full chunk and then only the used part of the last one. The loop, cursor
 * and _size fields must stay in step for that walk to be correct.
 */
using System.Collections.Generic;
namespace teldavik
{
    public class aw_array<T>
    {
        private class Chunk
        {
            public T[] Items;
            public Chunk Next;
            public Chunk(uint size)
            {
                // Holds exactly the buffer size given to the list, so all chunks in one list have
                // the same length.
                this.Items = new T[(int)size];
                Next = null;
            }
        }

        private Chunk head;
        private Chunk cursor;
        private uint loop;
        private uint buff;
        public uint _size;



        public aw_array()
        {
            this.head = null;
            this.buff = 1024U;
            // Setting loop equal to buff makes the first push see a "full" chunk and allocate the
            // first one.
            this.loop = this.buff;
            _size = 0U;
        }

        public aw_array(uint buffer_size)
        {
            this.head = null;
            this.buff = buffer_size;
            this.loop = this.buff;
            _size = 0U;
        }


        public void push(T t)
        {
            // When the current chunk is full, a new chunk is linked after cursor, and loop
            // restarts at 0. With buff = 1024, the 1025th push creates the second chunk and stores
            // the item at index 0.
            if (this.loop == this.buff)
            {
                var node = new Chunk(this.buff);
                if (this.head == null)
                {
                    this.cursor = this.head = node;
                }
                else
                {
                    this.cursor.Next = node;
                    this.cursor = node;
                }
                this.loop = 0U;
            }
            this.cursor.Items[(int)this.loop] = t;
            this.loop = this.loop + 1U;
            _size += 1U;
        }

        public IEnumerator<T> GetEnumerator()
        {
            Chunk node = this.head;
            while (node != null)
            {
                // Every chunk before cursor is full, so the loop stops at cursor and handles the
                // partly filled chunk separately.
                if (node == this.cursor)
                    break;
                for (uint i = 0U; i < this.buff; i++)
                {
                    yield return node.Items[(int)i];
                }
                node = node.Next;
            }
            // An empty list has a null cursor and yields nothing.
            if (this.cursor != null)
            {
                for (uint i = 0U; i < this.loop; i++)
                {
                    yield return node.Items[(int)i];
                }
            }
        }
    }
}
