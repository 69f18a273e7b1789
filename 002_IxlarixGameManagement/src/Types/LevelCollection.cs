/*
 * Loads score levels once, through a lazily created singleton, and maps a score to the level it
 * falls in. The private Instance property builds the single LevelCollection with double-checked
 * locking. Its constructor fills a SortedList from PlayerDataGateway.GetLevels and sets StartDate
 * to the first day of the current month. The static lookups walk that list and fall back to level
 * 1 or a default Level.
 */
using System;
using System.Collections.Generic;

using Ixlarix.GameManagement.Gateways;

namespace Ixlarix.GameManagement.Types
{
    public class Level
    {
        private int levelID;
        private int maxPoints;
        private string maleName;
        private string femaleName;

        public int LevelID
        {
            get { return levelID; }
            set { levelID = value; }
        }
        public int MaxPoints
        {
            get { return maxPoints; }
            set { maxPoints = value; }
        }
        public string MaleName
        {
            get { return maleName; }
            set { maleName = value; }
        }
        public string FemaleName
        {
            get { return femaleName; }
            set { femaleName = value; }
        }

        /// <summary>
        /// Default level returned by GetLevelByScore when no loaded level fits: id 1 and 0 max
        /// points.
        /// </summary>
        public Level()
        {
            maxPoints = 0;
            maleName = "Cittadino";
            femaleName = "Cittadina";
            levelID = 1;
        }
        public Level(int levelID, int maxPoints, string maleName, string femaleName)
        {
            this.levelID = levelID;
            this.maxPoints = maxPoints;
            this.maleName = maleName;
            this.femaleName = femaleName;
        }
    }
    public class LevelCollection
    {
        #region Initialize the collection
        private static object syncRoot = new Object();
        /// <summary>
        /// volatile makes the instance, once published under the lock, visible to threads that
        /// check it without locking.
        /// </summary>
        private static volatile LevelCollection instance = null;
        private static LevelCollection Instance
        {
            get
            {
                if (instance == null)
                {
                    lock (syncRoot)
                    {
                        if (instance == null)
                            instance = new LevelCollection();
                    }
                }
                return instance;
            }
        }
        #endregion

        private DateTime startDate;

        public static DateTime StartDate
        {
            get { return LevelCollection.Instance.startDate; }
            set { LevelCollection.Instance.startDate = value; }
        }
        public static SortedList<int,Level> RetrieveList() {
            return LevelCollection.Instance.levelCollection;
        }

        private SortedList<int, Level> levelCollection = new SortedList<int, Level>();

        /// <summary>
        /// Any exception is swallowed, leaving an empty list and StartDate at DateTime.MinValue if
        /// it is thrown before that assignment.
        /// </summary>
        public LevelCollection()
        {
            try
            {
                PlayerDataGateway gateway = new PlayerDataGateway();
                this.levelCollection = gateway.GetLevels();

                startDate = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);
            }
            catch { }
        }

        /// <summary>
        /// Returns the LevelID of the first checked entry whose MaxPoints is at least the score, or
        /// 1 when none qualifies, including when the list is empty.
        /// </summary>
        public static int GetLevelIDByScore(double Score)
        {
            for (int i = 0; i < LevelCollection.Instance.levelCollection.Count; i++)
            {
                if (LevelCollection.Instance.levelCollection[i].MaxPoints >= Score)
                {
                    return LevelCollection.Instance.levelCollection[i].LevelID;
                }
            }

            return 1;
        }
        public static Level GetLevelByScore(double Score)
        {
            // Values come in ascending key order. With levels of 100 and 500 MaxPoints in that key
            // order, a score of 250 returns the second one, and 600 returns the default Level.
            foreach (Level l in LevelCollection.Instance.levelCollection.Values)
            {
                if (l.MaxPoints >= Score)
                {
                    return l;
                }
            }

            return new Level();
        }
    }
}
