/*
 * Stores a two-dimensional grid of doubles as a grid of equally sized dense MathNet matrices, so
 * no single allocation has to hold the whole array. The constructor allocates every chunk up
 * front. The indexer splits each coordinate into a chunk index and an offset inside that chunk.
 * GetLength reports the sizes passed to the constructor, not the padded chunk total.
 */
using System;
using MathNet.Numerics.LinearAlgebra;

namespace MyFITS
{
    public class ChunkedDoubleArray
    {
        private readonly int arraySizeX;
        private readonly int arraySizeY;
        private readonly int chunkSizeX;
        private readonly int chunkSizeY;
        private readonly Matrix<double>[,] chunks;

        public ChunkedDoubleArray(int sizeX, int sizeY, int chunkSizeX, int chunkSizeY)
        {
            arraySizeX = sizeX;
            arraySizeY = sizeY;
            this.chunkSizeX = chunkSizeX;
            this.chunkSizeY = chunkSizeY;

            // Ceiling division: for sizeX 10 and chunkSizeX 4, (10 + 3) / 4 = 3 chunks, covering
            // 12 columns with the last two unused.
            int numChunksX = (arraySizeX + chunkSizeX - 1) / chunkSizeX;
            int numChunksY = (arraySizeY + chunkSizeY - 1) / chunkSizeY;

            chunks = new Matrix<double>[numChunksX, numChunksY];

            for (int i = 0; i < numChunksX; i++)
            {
                for (int j = 0; j < numChunksY; j++)
                {
                    chunks[i, j] = Matrix<double>.Build.Dense(chunkSizeX, chunkSizeY);
                }
            }
        }

        public double this[int x, int y]
        {
            get
            {
                // For x 9 and chunkSizeX 4, the value lives in chunk 2 at inner index 1.
                int chunkX = x / chunkSizeX;
                int chunkY = y / chunkSizeY;
                int innerX = x % chunkSizeX;
                int innerY = y % chunkSizeY;

                return chunks[chunkX, chunkY][innerX, innerY];
            }
            set
            {
                int chunkX = x / chunkSizeX;
                int chunkY = y / chunkSizeY;
                int innerX = x % chunkSizeX;
                int innerY = y % chunkSizeY;

                chunks[chunkX, chunkY][innerX, innerY] = value;
            }
        }

        public int GetLength(int dimension)
        {
            if (dimension == 0)
            {
                return arraySizeX;
            }
            else if (dimension == 1)
            {
                return arraySizeY;
            }
            else
            {
                throw new IndexOutOfRangeException("Invalid dimension index.");
            }
        }
    }
}
