/*
 * Jump points form a tree in which each point holds display text, detail text, an order value and
 * the key of the tree node it leads to, plus its parent and a child list. Counting and the group
 * case of the contains test walk the child lists recursively, so every Childs list they reach must
 * be non-null. The parameterless constructor leaves Childs null.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using AuditData.TreeNodes;
using AuditData.Handler.JumpPoints;

namespace  AuditData.Handler.JumpPoints
{
    [XmlInclude(typeof(AuditData.Handler.JumpPoints.GroupJumpPoint))]
    [XmlInclude(typeof(AuditData.Handler.JumpPoints.TreeJumpPoint))]
    public abstract class BaseJumpPoint
    {

        #region "Fields"
        private double _OrderIndex;
        private Guid _ADNodeKey;
        private String _Text = null;
        private String _DetailText = null;
        private BaseJumpPoint _Parent = null;
        private List<BaseJumpPoint> _Childs = null;

        #endregion

        #region Properties

        public double OrderIndex
        {
            get { return _OrderIndex; }
            set { _OrderIndex = value; }
        }

         #endregion Properties

        #region "Functions"

        /// <summary>
        /// Counts this point if it is a TreeJumpPoint with a parent, then adds the counts of every
        /// descendant.
        /// </summary>
        private int CountJumpPointsRec()
        {
            int iRet = 0;
            if (this is TreeJumpPoint&&Parent!=null)
            {
                iRet++;
            }
            foreach (BaseJumpPoint poBaseJumpPoint in Childs)
            {
                iRet += poBaseJumpPoint.CountJumpPointsRec();
            }
            return iRet;
        }

        /// <summary>
        /// Counts only below this point, never the point itself. Example: a group with two tree
        /// jump points and a subgroup holding one more gives 3.
        /// </summary>
        public int CountJumpPoints()
        {
            int iRet = 0;
            foreach (BaseJumpPoint poBaseJumpPoint in Childs)
            {
                iRet += poBaseJumpPoint.CountJumpPointsRec();
            }
            return iRet;
        }
        
        /// <summary>
        /// Gives " (3)" for three counted points and an empty string for none.
        /// </summary>
        public string GetJumpPointSubCountExtension()
        {
            int iJPCount = CountJumpPoints();
            if (iJPCount == 0)
            {
                return "";
            }
            return " ("+iJPCount.ToString()+")";
        }
        #endregion

        /// <summary>
        /// A point whose exact type is not GroupJumpPoint is itself a jump point. A group is true
        /// only if some descendant at any depth is one, so a group of empty groups gives false.
        /// </summary>
        public bool ContainsJumpPoint()
        {
            if(GetType()!=typeof(GroupJumpPoint))
                return true;

            foreach (BaseJumpPoint poChild in Childs)
            {
                if (poChild.ContainsJumpPoint())
                    return true;
            }

            return false;
        }

        #region "Constructors"

        protected BaseJumpPoint()
        { }

        public BaseJumpPoint(BaseJumpPoint poParent, String psText, String psDetailText, Guid poNodeKey)
        {
            _Parent = poParent;
            _Childs = new List<BaseJumpPoint>();
            _Text = psText;
            _DetailText = psDetailText;
            _ADNodeKey = poNodeKey;
        }

        #endregion


        public Guid ADNodeKey
        {
            get { return _ADNodeKey; }
            set { _ADNodeKey = value; }
        }

        public String Text
        {
            get { return _Text; }
            set { _Text = value; }
        }

        public String DetailText
        {
            get { return _DetailText; }
            set { _DetailText = value; }
        }


        #region "SubClass Functions"
        /// <summary>
        /// XmlSerializer skips this back link and writes only the child direction, so Parent is
        /// null after reading unless it is set again.
        /// </summary>
        [XmlIgnore()]
        public BaseJumpPoint Parent
        {
            get { return _Parent; }
            set { _Parent = value; }
        }

        /// <summary>
        /// Checks direct children only.
        /// </summary>
        public bool ChildNodeKeyExists(Guid poNodeKey)
        {
            foreach (BaseJumpPoint poChild in _Childs)
            {
                if (poChild.ADNodeKey.Equals(poNodeKey))
                    return true;
            }

            return false;
        }

        public List<BaseJumpPoint> Childs
        {
            get { return _Childs; }
            set { _Childs = value; }
        }


        #endregion

    }
}
